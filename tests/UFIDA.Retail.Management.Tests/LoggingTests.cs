using System;
using System.Windows.Forms;
using UFIDA.Retail.Common.Log;
using Xunit;

namespace UFIDA.Retail.Management.Tests
{
    /// <summary>系统日志 (frmLogging): an event the program records with AppLog is listed, newest first.</summary>
    public class LoggingTests : IDisposable
    {
        private readonly string message = "日志测试 " + Guid.NewGuid();

        public LoggingTests()
        {
            Store.Use("RetailStore");
        }

        public void Dispose()
        {
            Store.Execute("DELETE FROM AppLog WHERE fchrMessage = @p0", message);
        }

        [Fact]
        public void RecordedEventIsListed()
        {
            AppLog.WriteEntry(message, AppLogEntryType.Error);
            frmLogging log = new frmLogging();
            log.Show();
            ListView list = Dialogs.Field<ListView>(log, "listLog");
            Assert.True(list.Items.Count > 0);
            Assert.Equal(message, list.Items[0].SubItems[2].Text);
            Assert.Equal("错误", list.Items[0].SubItems[1].Text);
            log.Close();
        }
    }
}
