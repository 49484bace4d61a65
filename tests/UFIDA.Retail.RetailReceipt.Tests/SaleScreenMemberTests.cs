using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.GatheringReceipt.Tests;
using Xunit;

namespace UFIDA.Retail.RetailReceipt.Tests
{
    public sealed partial class SaleScreenTests
    {
        /// <summary>
        /// 新增会员 on the sale screen opens the member entry with its fields (the template's control kinds),
        /// its window size and the store's salespeople to choose from.
        /// </summary>
        [Fact]
        public void NewMemberOnTheSaleScreenOpensTheMemberEntry()
        {
            string employee = Guid.NewGuid().ToString();
            // The entry keeps its size and place in the sale template when it closes: the test puts the file back.
            string template = Tools.GetTemplateFileFullName(Tools.GetStringSysPara("DataPath") + "\\xml\\Receipt\\单据_零售单模板.xml");
            byte[] kept = File.ReadAllBytes(template);
            Execute("INSERT INTO Employee (fchrEmployeeID, fchrEmployeeCode, fchrEmployeeName) VALUES (@p0, 'T27B', N'测试营业员')", employee);
            try
            {
                OpenScreen();
                int height = 0;
                object sex = null;
                DataTable salespeople = null;
                using (Dialogs dialogs = new Dialogs())
                {
                    dialogs.On("frmVIPConsumerInfoModify", delegate(Form form)
                    {
                        UCValueControlContainer fields = Dialogs.Field<UCValueControlContainer>(form, "ucContainer");
                        height = form.Height;
                        sex = fields.GetControl("fnarsex");
                        salespeople = Dialogs.Field<ComboBox>(fields.GetControl("fchrEmployee"), "comboBox1").DataSource as DataTable;
                        form.Close();
                    });
                    Button(screen, "新增会员").PerformClick();
                    Dialogs.Pump(500);
                    Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
                }
                Assert.InRange(height, 100, 2000);
                Assert.IsType<ExComboBox>(sex);
                Assert.Contains(salespeople.Rows.Cast<DataRow>(), row => row.ItemArray.Contains("测试营业员"));
            }
            finally
            {
                Execute("DELETE FROM Employee WHERE fchrEmployeeID = @p0", employee);
                File.WriteAllBytes(template, kept);
            }
        }

        private static IButtonControl Button(Control parent, string text)
        {
            foreach (Control child in parent.Controls)
            {
                if (child is IButtonControl && child.Text == text)
                {
                    return (IButtonControl)child;
                }
                IButtonControl found = Button(child, text);
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }
    }
}
