/*
 * Checks the question raised when a mobile number of 12345 is typed into the member entry and
 * finish is pressed. It checks three places: Add and Edit on the member list screen, and the
 * card-issue button on the member card screen. Each time, the shared Finish helper answers the
 * question No and closes the entry. At the end, the seeded member's stored mobile must be
 * unchanged.
 */
using System;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Tests;
using Xunit;

namespace UFIDA.Retail.VipDoWith.Tests
{
    /// <summary>
    /// The member entry's mobile check (VipDoWith.CheckMobile), which runs only in the windows titled 新增
    /// and 修改: the entry of 会员资料's 新增 and 修改 (frmList with 档案_VIP客户管理_R) and of 会员发卡's 发卡.
    /// </summary>
    public class MemberEntryMobileTests : IDisposable
    {
        private readonly string member = Guid.NewGuid().ToString();
        private readonly Form host = new Form();

        public MemberEntryMobileTests()
        {
            StoreDatabase.Prepare();
            UserAssemblys.InitAssemblys();
            // The seeded member gives Edit a row to pick and a mobile to compare at the end.
            StoreDatabase.Execute("INSERT INTO VipConsumer (fchrVipConsumerID, fnarConsumerName, fnarMobilePhone) VALUES (@p0, N'手机检查', '13800000000')", member);
        }

        public void Dispose()
        {
            host.Dispose();
            StoreDatabase.Execute("DELETE FROM VipConsumer WHERE fchrVipConsumerID = @p0", member);
        }

        [Fact]
        public void AnUnlikelyMobileIsQuestionedInNewChangeAndCardEntries()
        {
            frmList list = new frmList(host, "档案_VIP客户管理_R");
            list.Show();
            Assert.Equal("移动电话号码可能不正确，是否继续？", Finish(list, "btnAdd", "cmdVipConsumer"));
            ExUltraGrid grid = ((ExPageGrid)list.init.ListGrid).DataGrid;
            DataTable members = ((DataSet)grid.DataSource).Tables[ApplicationConstraints.DetailTableName];
            // Selects the seeded member by its index in the grid's detail table, so Edit opens
            // that member.
            grid.CurrentRowIndex = members.Rows.IndexOf(Array.Find(members.Select(), r => member.Equals(r["fchrVipConsumerID"])));
            Assert.Equal("移动电话号码可能不正确，是否继续？", Finish(list, "btnEdit", "cmdVipConsumer"));
            list.Close();
            FrmBase screen = new FrmBase(host, "档案_会员发卡");
            screen.Show();
            // The card screen's entry keeps its finish under cmdVipCode, while the list's entry
            // uses cmdVipConsumer, which is why the third argument differs.
            Assert.Equal("移动电话号码可能不正确，是否继续？", Finish(screen, "btnIssueCard", "cmdVipCode"));
            screen.Close();
            // Answered No: the member keeps the mobile it had.
            Assert.Equal("13800000000", StoreDatabase.Scalar("SELECT fnarMobilePhone FROM VipConsumer WHERE fchrVipConsumerID = @p0", member));
        }

        /// <summary>
        /// Clicks the screen's button and, in the member entry it opens, types the mobile "12345" and presses
        /// its finish; answers the question No, closes the entry and returns the question's text.
        /// </summary>
        private static string Finish(Form screen, string button, string finish)
        {
            string asked = null;
            bool entered = false;
            Timer timer = new Timer();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                // Message boxes are handled before the entry, so the question is read and answered
                // on the tick that finds it.
                Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
                frmDetail detail = Application.OpenForms.OfType<frmDetail>().FirstOrDefault(f => f.Visible);
                if (box != null)
                {
                    asked = (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
                    box.DialogResult = DialogResult.No;
                }
                else if (detail != null && asked != null)
                {
                    // A question already answered means the entry is closed on the next tick that
                    // still finds it open.
                    detail.Close();
                }
                else if (detail != null && !entered)
                {
                    // Set before typing, so later ticks never type the mobile again.
                    entered = true;
                    ((IValueControl)HandleEventHelper.FindControl("fnarmobilephone", detail)).ControlValue = "12345";
                    CommandButton command = (CommandButton)HandleEventHelper.FindControl(finish, detail);
                    // Pressed through BeginInvoke so this tick returns and a later tick can answer
                    // the question.
                    detail.BeginInvoke((MethodInvoker)delegate { ((Button)command.GetButton(DetailCommand.Finish)).PerformClick(); });
                }
            };
            timer.Start();
            ((Button)HandleEventHelper.FindControl(button, screen)).PerformClick();
            timer.Stop();
            // Holds the last question's text, or null if no question appeared.
            return asked;
        }
    }
}
