using System;
using System.Data;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Tests;
using Xunit;

namespace UFIDA.Retail.VipDoWith.Tests
{
    /// <summary>
    /// The member card screen (Data/XML/Receipt/档案_会员发卡.xml) as 007 builds it: its member entry,
    /// with the card check of VipDoWith on the finish button before the member is saved.
    /// </summary>
    public class MemberCardScreenTests : IDisposable
    {
        private readonly string member = Guid.NewGuid().ToString();
        private readonly string card = "T9" + Guid.NewGuid().ToString("N").Substring(0, 10);
        private readonly Form host = new Form();
        private readonly frmDetail detail = new frmDetail();
        private readonly FrmBase screen;

        public MemberCardScreenTests()
        {
            StoreDatabase.Prepare();
            StoreDatabase.Execute("INSERT INTO VipConsumer (fchrVipConsumerID, fnarConsumerName) VALUES (@p0, N'李四')", member);
            SysPara.AddSysPara("操作员ID", "00000000-0000-0000-0000-000000000001");
            SysPara.AddSysPara("操作员名称", "测试员");
            XmlDocument template = Tools.LoadXml(Path.Combine(SysPara.DataPath, "XML/Receipt/档案_会员发卡.xml"), true);
            screen = new FrmBase(host, "档案_会员发卡");
            // As the toolbar's 发卡 opens it (HandleEvent.AddDetail): a blank row of the grid for the entry.
            Init init = screen.Init;
            DataTable rows = ((DataSet)init.DGrid.DataSource).Tables[ApplicationConstraints.DetailTableName];
            rows.Rows.Add(rows.NewRow());
            detail.XmlDoc = template;
            detail.InitForm(init);
            detail.Show();
        }

        public void Dispose()
        {
            detail.Close();
            screen.Close();
            host.Dispose();
            StoreDatabase.Execute("DELETE FROM VipConsumer WHERE fchrVipCards = @p0", card);
            StoreDatabase.Execute("DELETE FROM VipCodeCollate WHERE fchrVipCode = @p0", card);
            StoreDatabase.Execute("DELETE FROM VipConsumer WHERE fchrVipConsumerID = @p0", member);
        }

        private void Card(string owner)
        {
            StoreDatabase.Execute("INSERT INTO VipCodeCollate (fchrVipCode, fchrVipConsumerID, fbitUse) VALUES (@p0, @p1, 0)", card, owner);
        }

        /// <summary>
        /// Enters a name and the card and presses finish, answering a question box with answer; returns its text.
        /// </summary>
        private string Finish(DialogResult answer)
        {
            ((RefControl)HandleEventHelper.FindControl("fchrVipCode", detail)).ControlValue = card;
            return Press(DetailCommand.Finish, answer);
        }

        /// <summary>Presses the entry's button, answering a message box with answer; returns its text.</summary>
        private string Press(DetailCommand button, DialogResult answer)
        {
            ((IValueControl)HandleEventHelper.FindControl("fnarConsumerName", detail)).ControlValue = "张三";
            CommandButton command = (CommandButton)HandleEventHelper.FindControl("cmdVipCode", detail);
            string asked = null;
            Timer timer = new Timer();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                foreach (Form form in Application.OpenForms)
                {
                    if (form.GetType().Name != "MessageBoxForm") continue;
                    asked = (string)form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
                    form.DialogResult = answer;
                    return;
                }
            };
            timer.Start();
            ((Button)command.GetButton(button)).PerformClick();
            timer.Stop();
            return asked;
        }

        private bool CardInUse()
        {
            return Convert.ToBoolean(StoreDatabase.Scalar("SELECT fbitUse FROM VipCodeCollate WHERE fchrVipCode = @p0", card));
        }

        [Fact]
        public void CardOfAnotherMemberIsGivenOnlyWhenTheCashierAgrees()
        {
            Card(member);
            Assert.Equal("该会员卡已被会员李四使用，是否继续？", Finish(DialogResult.No));
            Assert.False(CardInUse());
            Assert.NotNull(Finish(DialogResult.Yes));
            Assert.True(CardInUse());
        }

        /// <summary>
        /// A member with no card is refused with the required-field message, as the head office needs the card's
        /// class; 退出 closes the entry.
        /// </summary>
        [Fact]
        public void AMemberWithoutACardIsRefusedAndTheEntryClosesWithItsExit()
        {
            Assert.Equal("会员卡号不能为空！", Press(DetailCommand.Finish, DialogResult.OK));
            Assert.Null(StoreDatabase.Scalar("SELECT fchrVipConsumerID FROM VipConsumer WHERE fnarConsumerName = N'张三'"));
            Press(DetailCommand.Exit, DialogResult.OK);
            Assert.False(detail.Visible);
        }
    }
}
