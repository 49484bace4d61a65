/*
 * Inserts a Setting row under a unique code, opens FrmParameter, finds the text box the page built
 * for that code, changes the value and saves it, then reads the stored value back; Dispose deletes
 * the row.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace UFIDA.Retail.Management.Tests
{
    /// <summary>参数设置 (FrmParameter): a parameter changed on its page and saved is stored in Setting.</summary>
    public class ParameterTests : IDisposable
    {
        private readonly string code = "MgmtTest" + Guid.NewGuid().ToString("N").Substring(0, 8);

        public ParameterTests()
        {
            Store.Use("RetailStore");
            // The initial value '5' is what the page must show before the change.
            Store.Execute("INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder, fbitCanBeModified) VALUES (@p0, N'测试参数', '5', 'int,99', 'int', 'System', 999, 1)", code);
        }

        public void Dispose()
        {
            Store.Execute("DELETE FROM Setting WHERE fchrCode = @p0", code);
        }

        [Fact]
        public void ChangedParameterIsSaved()
        {
            FrmParameter parameters = new FrmParameter();
            parameters.Show();
            // The search takes in nested controls; Single fails if the page built none or more
            // than one text box for the code.
            TextBox box = parameters.Controls.Find(code, true).OfType<TextBox>().Single();
            Assert.Equal("5", box.Text);
            box.Text = "42";
            Dialogs.Field<Button>(parameters, "btnSave").PerformClick();
            // The value asserted below is read only after the form is closed.
            parameters.Close();
            Assert.Equal("42", Store.Scalar("SELECT fchrValue FROM Setting WHERE fchrCode = @p0", code));
        }
    }
}
