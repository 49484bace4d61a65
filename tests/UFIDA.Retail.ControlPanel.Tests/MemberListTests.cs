using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using Xunit;

namespace UFIDA.Retail.ControlPanel.Tests
{
    /// <summary>
    /// The menu's member list (会员资料: frmList with Data/XML/Receipt/档案_VIP客户管理_R.xml): it lists
    /// the store's members on opening, and its 消费查询 opens the purchases of the member picked.
    /// </summary>
    public class MemberListTests : IDisposable
    {
        private const string ConnectionString = "Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1;Connect Timeout=30";

        private readonly string member = Guid.NewGuid().ToString();
        private readonly Form host = new Form();

        public MemberListTests()
        {
            SysPara.AddSysPara("SysConn", ConnectionString);
            SysPara.AddSysPara("DataPath", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../Data")));
            UserAssemblys.InitAssemblys();
            Execute("INSERT INTO VipConsumer (fchrVipConsumerID, fnarConsumerName) VALUES (@p0, N'会员列表测试')");
        }

        public void Dispose()
        {
            host.Dispose();
            Execute("DELETE FROM VipConsumer WHERE fchrVipConsumerID = @p0");
        }

        [Fact]
        public void PurchasesOfThePickedMemberOpenFromTheList()
        {
            frmList list = new frmList(host, "档案_VIP客户管理_R");
            list.Show();
            ExUltraGrid grid = ((ExPageGrid)list.init.ListGrid).DataGrid;
            DataTable members = ((DataSet)grid.DataSource).Tables[ApplicationConstraints.DetailTableName];
            int row = members.Rows.IndexOf(Array.Find(members.Select(), r => member.Equals(r["fchrVipConsumerID"])));
            Assert.True(row >= 0);
            grid.CurrentRowIndex = row;

            string shown = null;
            Timer timer = new Timer();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                foreach (Form form in Application.OpenForms)
                {
                    if (form.GetType().Name == "frmVipConsumer" && form.Visible)
                    {
                        shown = ((Label)form.GetType().GetField("lblConsumerName", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form)).Text;
                        form.Close();
                        return;
                    }
                }
            };
            timer.Start();
            ((Button)HandleEventHelper.FindControl("btnConsume", list)).PerformClick();
            timer.Stop();
            list.Close();
            Assert.Equal("会员列表测试", shown);
        }

        private void Execute(string sql)
        {
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                command.Parameters.AddWithValue("@p0", member);
                connection.Open();
                command.ExecuteNonQuery();
            }
        }
    }
}
