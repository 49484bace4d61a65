/*
 * Opens the member list screen (frmList with the 档案_VIP客户管理_R layout) on a host form that is never
 * shown, against a SQL Server database at a fixed connection string, and drives it as a user
 * would. Buttons are clicked with PerformClick while a 50 ms WinForms timer, ticking inside the
 * modal loops those clicks start, finds the entry or purchases window that opened, reads or types
 * into it, and finishes or closes it. Each test instance gets its own member GUID and card code.
 * The constructor registers system parameters and inserts that member, and Dispose removes the
 * rows the tests added. Execute binds the two values as @p0 and @p1, and Scalar reads single
 * values back for the asserts.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using Xunit;

namespace UFIDA.Retail.ControlPanel.Tests
{
    /// <summary>
    /// The menu's member list (会员资料: frmList with Data/XML/Receipt/档案_VIP客户管理_R.xml): it lists
    /// the store's members on opening, its 消费查询 opens the purchases of the member picked, its 新增 and
    /// 修改 the member entry.
    /// </summary>
    public class MemberListTests : IDisposable
    {
        /// <summary>
        /// Every test and both SQL helpers use this one connection.
        /// </summary>
        private const string ConnectionString = "Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1;Connect Timeout=30";

        /// <summary>
        /// xUnit builds a new instance for each test, so each test inserts, finds and deletes only
        /// its own member.
        /// </summary>
        private readonly string member = Guid.NewGuid().ToString();
        private readonly string card = "T7" + Guid.NewGuid().ToString("N").Substring(0, 10);
        private readonly Form host = new Form();

        public MemberListTests()
        {
            // Registered before any test builds a frmList.
            SysPara.AddSysPara("SysConn", ConnectionString);
            // ../Data is resolved against the test binaries' folder to an absolute path.
            SysPara.AddSysPara("DataPath", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../Data")));
            UserAssemblys.InitAssemblys();
            // A member of this store, her mobile kept as typed (the list shows it as it stands).
            Execute("INSERT INTO VipConsumer (fchrVipConsumerID, fnarConsumerName, fnarMobilePhone) VALUES (@p0, N'会员列表测试', '13800000000')");
        }

        public void Dispose()
        {
            host.Dispose();
            // The name prefix also removes members the add tests created, including the one
            // renamed by the edit test, since 会员列表新增乙 shares the prefix.
            Execute("DELETE FROM VipConsumer WHERE fchrVipConsumerID = @p0 OR fnarConsumerName LIKE N'会员列表新增%'");
            // Only this instance's pool card goes, since the code is unique per instance.
            Execute("DELETE FROM VipCodeCollate WHERE fchrVipCode = @p1");
        }

        /// <summary>
        /// 新增 opens the member entry: a name, a mobile and a free card of the pool typed into the card field,
        /// finished, make a new member of the store with that card and its class, the card used, shown in the
        /// list; 修改 on it opens the entry with its data and card, and the name changed there is saved, the
        /// member's join date kept.
        /// </summary>
        [Fact]
        public void AMemberIsAddedAndChangedFromTheList()
        {
            // Store id and web server settings go into both SysPara and AppConfig.Instance before
            // the list is built.
            SysPara.AddSysPara("StoreId", "50000000-0000-0000-0000-000000000001");
            SysPara.AddSysPara("WebServerAddress", "127.0.0.1");
            SysPara.AddSysPara("WebServerPort", "8080");
            SysPara.AddSysPara("EnableProxy", false);
            AppConfig.Instance.WebServerAddress = "127.0.0.1";
            AppConfig.Instance.WebServerPort = 8080;
            // The pool card starts unused (fbitUse 0) with class C7; the second assert below
            // expects it marked used (1), tied to the new member, and C7 carried over to the
            // member.
            Execute("INSERT INTO VipCodeCollate (fchrVipCode, fbitUse, fchrVIPCardClassID) VALUES (@p1, 0, 'C7')");
            frmList list = new frmList(host, "档案_VIP客户管理_R");
            list.Show();
            Enter(list, "btnAdd", "会员列表新增甲", "13912345678", card);
            Assert.Equal("13912345678", Convert.ToString(Scalar("SELECT fnarMobilePhone FROM VipConsumer WHERE fnarConsumerName = N'会员列表新增甲'")));
            Assert.Equal(card, Scalar("SELECT c.fchrVipCards FROM VipConsumer c INNER JOIN VipCodeCollate v ON v.fchrVipCode = c.fchrVipCards AND v.fchrVipConsumerID = c.fchrVipConsumerID AND v.fbitUse = 1 WHERE c.fnarConsumerName = N'会员列表新增甲' AND c.fchrVIPCardClassID = 'C7'"));

            ExUltraGrid grid = ((ExPageGrid)list.init.ListGrid).DataGrid;
            DataTable members = ((DataSet)grid.DataSource).Tables[ApplicationConstraints.DetailTableName];
            // DataTable column lookup falls back to a case-insensitive match, so the lower-case
            // column name still finds the mobile column; Array.Find returning null here would
            // throw.
            Assert.Equal("13800000000", Array.Find(members.Select(), r => "会员列表测试".Equals(r["fnarConsumerName"]))["fnarmobilephone"]);
            DataRow added = Array.Find(members.Select(), r => "会员列表新增甲".Equals(r["fnarConsumerName"]));
            Assert.NotNull(added);
            // Selecting the added row makes 修改 open that member.
            grid.CurrentRowIndex = members.Rows.IndexOf(added);
            // Known join dates are written first so the asserts after the edit can show that
            // saving kept them.
            Execute("UPDATE VipConsumer SET fdtmDate = '2026-11-01', fdtmApplyTime = '2026-11-01' WHERE fnarConsumerName = N'会员列表新增甲'");
            // With mobile and card null only the name is typed; the returned card text is what the
            // entry showed on opening, expected to be the card given when adding.
            Assert.Equal(card, Enter(list, "btnEdit", "会员列表新增乙", null, null));
            list.Close();
            Assert.Equal(new DateTime(2026, 11, 1), Scalar("SELECT fdtmDate FROM VipConsumer WHERE fnarConsumerName = N'会员列表新增乙' AND fdtmApplyTime = '2026-11-01'"));
            Assert.Equal("13912345678", Convert.ToString(Scalar("SELECT fnarMobilePhone FROM VipConsumer WHERE fnarConsumerName = N'会员列表新增乙'")));
            // No row left under the old name shows the edit updated the member rather than adding
            // another one.
            Assert.Null(Scalar("SELECT fchrVipConsumerID FROM VipConsumer WHERE fnarConsumerName = N'会员列表新增甲'"));
        }

        /// <summary>A new store's first member: 新增 in the empty list adds her with her card, and the list shows her.</summary>
        [Fact]
        public void TheFirstMemberIsAddedToAnEmptyList()
        {
            // Empties the member table, the fixture member included, so the list opens with no
            // rows.
            Execute("DELETE FROM VipConsumer");
            Execute("INSERT INTO VipCodeCollate (fchrVipCode, fbitUse) VALUES (@p1, 0)");
            frmList list = new frmList(host, "档案_VIP客户管理_R");
            list.Show();
            Enter(list, "btnAdd", "会员列表新增丙", null, card);
            DataTable members = ((DataSet)((ExPageGrid)list.init.ListGrid).DataGrid.DataSource).Tables[ApplicationConstraints.DetailTableName];
            list.Close();
            // Assert.Single fails unless the list, refreshed after the add, holds exactly the one
            // new member.
            Assert.Equal("会员列表新增丙", Assert.Single(members.Select())["fnarConsumerName"]);
        }

        /// <summary>
        /// Clicks the list's button and, in the member entry it opens, types the name (and the mobile and card) and
        /// finishes; returns the card the entry showed when it opened.
        /// </summary>
        private static string Enter(frmList list, string button, string name, string mobile, string card)
        {
            // entered marks the first sighting of a visible entry; shown holds the card text read
            // then.
            bool entered = false;
            string shown = null;
            Timer timer = new Timer();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                foreach (Form form in Application.OpenForms)
                {
                    // Boxes are answered Yes before entries are looked at, so a confirmation
                    // raised by Finish does not block the next steps.
                    if (form.GetType().Name == "MessageBoxForm")
                    {
                        form.DialogResult = DialogResult.Yes;
                        return;
                    }
                }
                foreach (Form form in Application.OpenForms)
                {
                    frmDetail detail = form as frmDetail;
                    if (detail == null || !detail.Visible) continue;
                    // The entry is still visible on a later tick after Finish, so it is closed to
                    // let the list's click return.
                    if (entered)
                    {
                        detail.Close();
                        return;
                    }
                    entered = true;
                    // Read before anything is typed, so for 修改 it is the card the member already
                    // has.
                    shown = ((RefControl)HandleEventHelper.FindControl("fchrVipCode", detail)).TextBox.Text;
                    ((IValueControl)HandleEventHelper.FindControl("fnarConsumerName", detail)).ControlValue = name;
                    if (mobile != null)
                    {
                        ((IValueControl)HandleEventHelper.FindControl("fnarmobilephone", detail)).ControlValue = mobile;
                    }
                    CommandButton command = (CommandButton)HandleEventHelper.FindControl("cmdVipConsumer", detail);
                    // Queued with BeginInvoke so the tick returns first; a box that Finish opens
                    // is then answered by a later tick from inside that box's loop.
                    detail.BeginInvoke((MethodInvoker)delegate
                    {
                        if (card != null)
                        {
                            // Typed and left as a cashier does: the card field looks the card up in the pool.
                            RefControl field = (RefControl)HandleEventHelper.FindControl("fchrVipCode", detail);
                            field.TextBox.Select();
                            field.TextBox.Text = card;
                            ((Control)HandleEventHelper.FindControl("fnarConsumerName", detail)).Select();
                        }
                        ((Button)command.GetButton(DetailCommand.Finish)).PerformClick();
                    });
                    return;
                }
            };
            timer.Start();
            ((Button)HandleEventHelper.FindControl(button, list)).PerformClick();
            // PerformClick returns only once the modal entry has closed, so the timer runs for the
            // whole entry.
            timer.Stop();
            // Fails when no entry ever appeared.
            Assert.True(entered);
            return shown;
        }

        /// <summary>The member entry that 新增 opens closes with its 退出, which hands the list back.</summary>
        [Fact]
        public void TheMemberEntryClosesWithItsExit()
        {
            frmList list = new frmList(host, "档案_VIP客户管理_R");
            list.Show();
            // exits counts ticks that saw a visible entry: the first queues the Exit click, and a
            // second means Exit left it open, so Cancel ends it and the assert of 1 fails.
            int exits = 0;
            Timer timer = new Timer();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                frmDetail detail = Application.OpenForms.OfType<frmDetail>().FirstOrDefault(f => f.Visible);
                if (detail != null && ++exits > 1)
                {
                    detail.DialogResult = DialogResult.Cancel; // still open after its 退出: let the test end
                }
                else if (detail != null)
                {
                    detail.BeginInvoke((MethodInvoker)delegate { ((Button)((CommandButton)HandleEventHelper.FindControl("cmdVipConsumer", detail)).GetButton(DetailCommand.Exit)).PerformClick(); });
                }
            };
            timer.Start();
            ((Button)HandleEventHelper.FindControl("btnAdd", list)).PerformClick();
            timer.Stop();
            list.Close();
            Assert.Equal(1, exits);
        }

        /// <summary>修改's 下一条 and 上一条 move the member entry to the list's next and previous member.</summary>
        [Fact]
        public void TheMemberEntryMovesToTheNextAndPreviousMember()
        {
            // A second member guarantees at least two rows for 下一条 and 上一条.
            Execute("INSERT INTO VipConsumer (fchrVipConsumerID, fnarConsumerName) VALUES (NEWID(), N'会员列表新增丁')");
            frmList list = new frmList(host, "档案_VIP客户管理_R");
            list.Show();
            ExUltraGrid grid = ((ExPageGrid)list.init.ListGrid).DataGrid;
            grid.CurrentRowIndex = 0;
            DataTable members = ((DataSet)grid.DataSource).Tables[ApplicationConstraints.DetailTableName];
            string[] shown = new string[3];
            int step = 0;
            Timer timer = new Timer();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                frmDetail detail = Application.OpenForms.OfType<frmDetail>().FirstOrDefault(f => f.Visible);
                if (detail == null) return;
                // After three names are recorded, an entry still open is ended with Cancel.
                if (step > 2) { detail.DialogResult = DialogResult.Cancel; return; }
                shown[step] = Convert.ToString(((IValueControl)HandleEventHelper.FindControl("fnarConsumerName", detail)).ControlValue);
                CommandButton command = (CommandButton)HandleEventHelper.FindControl("cmdVipConsumer", detail);
                // step is incremented before the compare: the first tick records a name and clicks
                // Next (step 1), the second Previous (step 2), the third Exit (step 3).
                DetailCommand next = ++step == 1 ? DetailCommand.Next : step == 2 ? DetailCommand.Previous : DetailCommand.Exit;
                detail.BeginInvoke((MethodInvoker)delegate { ((Button)command.GetButton(next)).PerformClick(); });
            };
            timer.Start();
            ((Button)HandleEventHelper.FindControl("btnEdit", list)).PerformClick();
            timer.Stop();
            list.Close();
            // Expects rows 0, 1, 0 of the list's detail table: the entry follows the table's row
            // order.
            Assert.Equal(new[] { members.Rows[0]["fnarConsumerName"], members.Rows[1]["fnarConsumerName"], members.Rows[0]["fnarConsumerName"] }, shown);
        }

        private static object Scalar(string sql)
        {
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                connection.Open();
                object value = command.ExecuteScalar();
                // DBNull is turned into null so Assert.Null can check for a missing or NULL value.
                return value == DBNull.Value ? null : value;
            }
        }

        [Fact]
        public void PurchasesOfThePickedMemberOpenFromTheList()
        {
            frmList list = new frmList(host, "档案_VIP客户管理_R");
            list.Show();
            ExUltraGrid grid = ((ExPageGrid)list.init.ListGrid).DataGrid;
            DataTable members = ((DataSet)grid.DataSource).Tables[ApplicationConstraints.DetailTableName];
            int row = members.Rows.IndexOf(Array.Find(members.Select(), r => member.Equals(r["fchrVipConsumerID"])));
            // Fails when the fixture member is not among the listed rows.
            Assert.True(row >= 0);
            grid.CurrentRowIndex = row;

            string shown = null;
            Timer timer = new Timer();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                foreach (Form form in Application.OpenForms)
                {
                    // The purchases window is matched by type name and read through its non-public
                    // lblConsumerName field.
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

        /// <summary>
        /// Every statement gets both parameters, and statements that use neither still run.
        /// </summary>
        private void Execute(string sql)
        {
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                command.Parameters.AddWithValue("@p0", member);
                command.Parameters.AddWithValue("@p1", card);
                connection.Open();
                command.ExecuteNonQuery();
            }
        }
    }
}
