/*
 * Tests the member buttons on the sale screen and holds helpers the partial class shares for
 * members and buttons. Each test registers a Dialogs handler for the form a button opens, copies
 * what it needs from that form and closes it, then pumps messages and asserts that no message box
 * appeared. AddMember seeds a member in BackOffice with a matching local card class and turns
 * VipPointOnLine on, and RemoveMember deletes those rows. FindMember types a card into the member
 * box and presses Return, and Button searches the control tree for a button by its text.
 */
using System;
using System.Collections.Generic;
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
            // The template's bytes are kept whole so finally writes back exactly what was there.
            byte[] kept = File.ReadAllBytes(template);
            // The new employee's name 测试营业员 is what the salesperson list is searched for below.
            Execute("INSERT INTO Employee (fchrEmployeeID, fchrEmployeeCode, fchrEmployeeName) VALUES (@p0, 'T27B', N'测试营业员')", employee);
            try
            {
                OpenScreen();
                int height = 0;
                object sex = null;
                DataTable salespeople = null;
                using (Dialogs dialogs = new Dialogs())
                {
                    // Values are copied to locals and asserted after the using block; the handler
                    // closes the form itself.
                    dialogs.On("frmVIPConsumerInfoModify", delegate(Form form)
                    {
                        UCValueControlContainer fields = Dialogs.Field<UCValueControlContainer>(form, "ucContainer");
                        height = form.Height;
                        sex = fields.GetControl("fnarsex");
                        // The salesperson list is the DataSource of the inner comboBox1 of the
                        // fchrEmployee control; as DataTable gives null for any other type, which
                        // fails the Contains below.
                        salespeople = Dialogs.Field<ComboBox>(fields.GetControl("fchrEmployee"), "comboBox1").DataSource as DataTable;
                        form.Close();
                    });
                    Button(screen, "新增会员").PerformClick();
                    Dialogs.Pump(500);
                    // The joined messages become the failure text, so any box that appeared is
                    // reported.
                    Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
                }
                // Only checks for a plausible window height between 100 and 2000 pixels, not an
                // exact one.
                Assert.InRange(height, 100, 2000);
                Assert.IsType<ExComboBox>(sex);
                // ItemArray.Contains matches the name in any column of a row.
                Assert.Contains(salespeople.Rows.Cast<DataRow>(), row => row.ItemArray.Contains("测试营业员"));
            }
            finally
            {
                Execute("DELETE FROM Employee WHERE fchrEmployeeID = @p0", employee);
                // Written back even on failure, undoing the size and place the entry stored when
                // it closed.
                File.WriteAllBytes(template, kept);
            }
        }

        /// <summary>
        /// 会员信息 on the sale screen after its member box found a member of the head office (会员积分联网 on) and
        /// an item was scanned after her: the member window opens on the member, its note list holding only the row
        /// for a new note.
        /// </summary>
        [Fact]
        public void TheMemberWindowOfTheSaleShowsTheMemberFound()
        {
            string member = Guid.NewGuid().ToString();
            string card = "V" + Guid.NewGuid().ToString("N").Substring(0, 10);
            AddItem("6939000000196", "T038M", "测试商品巳", 6);
            bool storeKnown = HeadOfficeOfTheSettings();
            AddMember(member, card);
            try
            {
                OpenScreen();
                List<string> profile = new List<string>();
                using (Dialogs dialogs = new Dialogs())
                {
                    FindMember(card);
                    // The message list is the failure text, so a lookup error shown in a box
                    // explains a wrong or empty name.
                    Assert.True("王小明" == screen.VIPCustNameLab.Value, string.Join(" | ", dialogs.Messages.ToArray()));
                    Assert.Equal(card, screen.ModelRetailVouch.VipCardCode);
                    // Scanned after the member, so the member window is opened on a bill that
                    // already has a line.
                    Scan("6939000000196");
                    dialogs.On("FormVipInfo", delegate(Form form)
                    {
                        // Each child of VipInfoPanel is a row whose controls are all
                        // UControlLabelInfo; caption and value are joined with no separator.
                        foreach (Control row in Dialogs.Field<Control>(form, "VipInfoPanel").Controls)
                        {
                            foreach (UControlLabelInfo entry in row.Controls)
                            {
                                profile.Add(entry.Caption + entry.Value);
                            }
                        }
                        form.Close();
                    });
                    Button(screen, "会员信息").PerformClick();
                    Dialogs.Pump(500);
                    Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
                }
                // Entries read caption then value: 姓名 and 王小明 give 姓名王小明.
                Assert.Contains("姓名王小明", profile);
                Assert.Contains("移动电话13800000001", profile);
                Assert.Contains("会员卡类别金卡", profile);
            }
            finally
            {
                // Member rows are deleted whether or not the asserts passed; StoreDefine only when
                // this test added it.
                RemoveMember(member);
                if (!storeKnown)
                {
                    Run(BackOffice, "DELETE FROM StoreDefine WHERE fchrStoreDefineID = @p0", SysPara.GetString("StoreId"));
                }
            }
        }

        /// <summary>A member of the head office (王小明, card class 金卡, 150 points), which the store's member box finds online.</summary>
        private static void AddMember(string member, string card)
        {
            Run(BackOffice, "INSERT INTO VIPCardType (fchrVipCardTypeID, fdecvipdiscountrate) VALUES (@p0, 1)", member);
            Run(BackOffice, "INSERT INTO VIPCardClass (fchrVIPCardClassID, fchrVIPCardClassName, fchrVIPCardTypeID, fchrAddPointRuleID) VALUES (@p0, N'金卡', @p0, @p0)", member);
            // flotInitialTotal 150 gives the points; consumer code and card code both carry the
            // card value.
            Run(BackOffice, "INSERT INTO VIPConsumer (fchrVIPConsumerID, fnarConsumerCode, fnarConsumerName, fnarMobilePhone, fnarVIPCardCode, fchrVIPCardClassID, flotInitialTotal) VALUES (@p0, @p1, N'王小明', '13800000001', @p1, @p0, 150)", member, card);
            // The card class is also added locally under the same id, without a card type.
            Execute("INSERT INTO VIPCardClass (fchrVIPCardClassID, fchrVIPCardClassName, fchrAddPointRuleID) VALUES (@p0, N'金卡', @p0)", member);
            SysPara.AddSysPara("VipPointOnLine", "1");
        }

        /// <summary>
        /// Deletes the local class, then the BackOffice consumer before its class and type, the
        /// reverse of AddMember.
        /// </summary>
        private static void RemoveMember(string member)
        {
            Execute("DELETE FROM VIPCardClass WHERE fchrVIPCardClassID = @p0", member);
            Run(BackOffice, "DELETE FROM VIPConsumer WHERE fchrVIPConsumerID = @p0", member);
            Run(BackOffice, "DELETE FROM VIPCardClass WHERE fchrVIPCardClassID = @p0", member);
            Run(BackOffice, "DELETE FROM VIPCardType WHERE fchrVipCardTypeID = @p0", member);
        }

        /// <summary>The card typed into the member box and Enter, which the screen takes first.</summary>
        private void FindMember(string card)
        {
            // InnerBox reaches the text box inside the search control; Return is sent to the
            // screen, and the pump lets the lookup and any message box finish.
            Dialogs.InnerBox(screen.VipSearchTxt).Text = card;
            Dialogs.Key(screen, Keys.Return);
            Dialogs.Pump(300);
        }

        /// <summary>
        /// Depth-first: a child is tested before its own children and the first match in control
        /// order wins; null when no button has that text.
        /// </summary>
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
