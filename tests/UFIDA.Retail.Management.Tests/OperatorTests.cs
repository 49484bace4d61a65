using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using Xunit;

namespace UFIDA.Retail.Management.Tests
{
    /// <summary>
    /// 操作员管理 (frmOperators): an operator added through frmEditOperator is listed as enabled, and is
    /// stored enabled with its password encrypted by its own salt, as the login reads it back.
    /// </summary>
    public class OperatorTests : IDisposable
    {
        private readonly string login = "T" + Guid.NewGuid().ToString("N").Substring(0, 12);

        public OperatorTests()
        {
            Store.Use("RetailStore");
        }

        public void Dispose()
        {
            Store.Execute("DELETE FROM Operator WHERE fchrLoginName = @p0", login);
        }

        [Fact]
        public void AddedOperatorIsListedAndCanLogIn()
        {
            frmOperators list = new frmOperators();
            list.Show();
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("frmEditOperator", delegate(Form form)
                {
                    Dialogs.Field<TextBox>(form, "txtLoginName").Text = login;
                    Dialogs.Field<TextBox>(form, "txtName").Text = "收银员";
                    Dialogs.Field<TextBox>(form, "txtPassword").Text = "Cash#1";
                    Dialogs.Field<TextBox>(form, "txtConfirmPassword").Text = "Cash#1";
                    Dialogs.Field<Button>(form, "btnSave").PerformClick();
                });
                Dialogs.Field<Button>(list, "btnAdd").PerformClick();

                DataTable shown = Dialogs.Field<DataTable>(list, "dtOperator");
                DataRow[] rows = shown.Select("fchrLoginName = '" + login + "'");
                Assert.True(rows.Length == 1, string.Join(" | ", dialogs.Messages.ToArray()));
                // The list's 是否启用 column is a CASE of bits, which its check box column shows as a bool.
                Assert.Equal(true, rows[0]["fbitEnableOper"]);
            }
            list.Close();

            // The login's own query and check (ViewOperator, enabled operators only).
            DataTable saved = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(Store.ConnectionString("RetailStore"),
                "SELECT fchrPassword, fchrSalt FROM ViewOperator WHERE (FBITENABLED=1) AND fchrLoginName='" + login + "'");
            Assert.Equal(1, saved.Rows.Count);
            Assert.NotEqual("Cash#1", saved.Rows[0]["fchrPassword"]);
            Assert.Equal("Cash#1", Tools.Decrypt(Tools.GetStringColumnValue(saved.Rows[0]["fchrPassword"]), Tools.GetStringColumnValue(saved.Rows[0]["fchrSalt"])));
        }
    }
}
