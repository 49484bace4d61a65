/*
 * Opens the member list screen and drives the entries behind its Add and Edit buttons. It checks
 * which card questions the entry's finish raises and what the store database holds afterwards. The
 * constructor seeds two members: member, whose card is marked used, and other, whose otherCard is
 * recorded with fbitUse 0. Finish clicks a list button; while that click runs, timer ticks fill
 * the entry, press finish, answer each message box No while collecting its text, and close the
 * entry. Pick selects member's row before each Edit.
 */
using System;
using System.Collections.Generic;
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
    /// The card of 会员资料's member entry (frmList with 档案_VIP客户管理_R): 修改 asks about a card only when another
    /// member holds it (VipDoWith.CheckVipCodeUsed), and 新增 refuses a member with no card.
    /// </summary>
    public class MemberEntryCardTests : IDisposable
    {
        private readonly string member = Guid.NewGuid().ToString();
        private readonly string other = Guid.NewGuid().ToString();
        private readonly string card = "T8" + Guid.NewGuid().ToString("N").Substring(0, 10);
        /// <summary>
        /// Each instance gets two new 12-character cards, so seeded rows never collide across
        /// tests.
        /// </summary>
        private readonly string otherCard = "T8" + Guid.NewGuid().ToString("N").Substring(0, 10);
        private readonly Form host = new Form();

        public MemberEntryCardTests()
        {
            StoreDatabase.Prepare();
            UserAssemblys.InitAssemblys();
            StoreDatabase.Execute("INSERT INTO VipConsumer (fchrVipConsumerID, fnarConsumerName, fchrVipCards) VALUES (@p0, N'卡检查甲', @p1), (@p2, N'卡检查乙', @p3)", member, card, other, otherCard);
            StoreDatabase.Execute("INSERT INTO VipCodeCollate (fchrVipCode, fchrVipConsumerID, fbitUse) VALUES (@p0, @p1, 1), (@p2, @p3, 0)", card, member, otherCard, other);
        }

        public void Dispose()
        {
            host.Dispose();
            // Edits rename the seeded members but keep their ids. The name match removes a member
            // the Add test would leave behind if its refusal failed.
            StoreDatabase.Execute("DELETE FROM VipConsumer WHERE fchrVipConsumerID IN (@p0, @p1) OR fnarConsumerName = N'卡检查丙'", member, other);
            StoreDatabase.Execute("DELETE FROM VipCodeCollate WHERE fchrVipCode IN (@p0, @p1)", card, otherCard);
        }

        [Fact]
        public void ChangeAsksOnlyAboutACardThatAnotherMemberHolds()
        {
            frmList list = new frmList(host, "档案_VIP客户管理_R");
            list.Show();
            Pick(list);
            // Edit with no card typed keeps member's own card. No question naming member itself
            // may appear, and the new name is saved.
            Assert.DoesNotContain("该会员卡已被会员卡检查甲使用，是否继续？", Finish(list, "btnEdit", "卡检查丁", null));
            Assert.Equal("卡检查丁", StoreDatabase.Scalar("SELECT fnarConsumerName FROM VipConsumer WHERE fchrVipConsumerID = @p0", member));
            Pick(list);
            // otherCard is held by other, so the first question must name other; it is answered
            // No.
            Assert.Equal("该会员卡已被会员卡检查乙使用，是否继续？", Finish(list, "btnEdit", "卡检查戊", otherCard).First());
            list.Close();
            // After that No, member still holds its own card.
            Assert.Equal(card, StoreDatabase.Scalar("SELECT fchrVipCards FROM VipConsumer WHERE fchrVipConsumerID = @p0", member));
        }

        [Fact]
        public void AddRefusesAMemberWithoutACard()
        {
            frmList list = new frmList(host, "档案_VIP客户管理_R");
            list.Show();
            // Exactly one message must appear, the empty-card refusal, and no member is saved
            // under that name.
            Assert.Equal(new[] { "会员卡号不能为空！" }, Finish(list, "btnAdd", "卡检查丙", null));
            list.Close();
            Assert.Null(StoreDatabase.Scalar("SELECT fchrVipConsumerID FROM VipConsumer WHERE fnarConsumerName = N'卡检查丙'"));
        }

        /// <summary>Picks the member in the list.</summary>
        private void Pick(frmList list)
        {
            ExUltraGrid grid = ((ExPageGrid)list.init.ListGrid).DataGrid;
            DataTable members = ((DataSet)grid.DataSource).Tables[ApplicationConstraints.DetailTableName];
            // Finds member's row in the grid's detail table by id and selects it by that row's
            // index.
            grid.CurrentRowIndex = members.Rows.IndexOf(Array.Find(members.Select(), r => member.Equals(r["fchrVipConsumerID"])));
        }

        /// <summary>
        /// Clicks the list's button and, in the member entry it opens, types the name (and the card) and presses its
        /// finish; answers each message No, closes the entry and returns the messages' texts.
        /// </summary>
        private static List<string> Finish(frmList list, string button, string name, string card)
        {
            List<string> asked = new List<string>();
            bool entered = false, finished = false;
            Timer timer = new Timer();
            timer.Interval = 50;
            // Ticks keep firing while the button's PerformClick is still running. Each tick
            // handles at most one thing, and open message boxes come first.
            timer.Tick += delegate
            {
                Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
                frmDetail detail = Application.OpenForms.OfType<frmDetail>().FirstOrDefault(f => f.Visible);
                if (box != null)
                {
                    // The box's text is read from its non-public msgbox_text field.
                    asked.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
                    box.DialogResult = DialogResult.No;
                }
                else if (detail != null && finished)
                {
                    // Once finish has been pressed and every box answered, an entry still open,
                    // such as a refused one, is closed here.
                    detail.Close();
                }
                else if (detail != null && !entered)
                {
                    // Set before typing, so later ticks that still see the entry do not type
                    // again.
                    entered = true;
                    ((IValueControl)HandleEventHelper.FindControl("fnarConsumerName", detail)).ControlValue = name;
                    // A null card leaves the card field as the entry opened it.
                    if (card != null)
                    {
                        ((RefControl)HandleEventHelper.FindControl("fchrVipCode", detail)).ControlValue = card;
                    }
                    CommandButton command = (CommandButton)HandleEventHelper.FindControl("cmdVipConsumer", detail);
                    // Finish is pressed through BeginInvoke, outside this tick, so later ticks can
                    // answer the boxes it raises. finished becomes true only after that click
                    // returns.
                    detail.BeginInvoke((MethodInvoker)delegate { ((Button)command.GetButton(DetailCommand.Finish)).PerformClick(); finished = true; });
                }
            };
            timer.Start();
            ((Button)HandleEventHelper.FindControl(button, list)).PerformClick();
            timer.Stop();
            return asked;
        }
    }
}
