using System;
using System.Data.SqlClient;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Tests;
using Xunit;

namespace UFIDA.Retail.VipDoWith.Tests
{
    /// <summary>
    /// 会员发卡 as the menu opens it (menu 0302: FrmBase with the template 档案_会员发卡): its 发卡 opens
    /// the member entry, and a new member with a free card of the pool, typed into the card field, finished
    /// there, is saved in the store database with the card and its class, the card used and offered no more,
    /// and sent to the head office (127.0.0.1:8080).
    /// </summary>
    public class MemberCardMenuTests : IDisposable
    {
        private readonly string card = "T8" + Guid.NewGuid().ToString("N").Substring(0, 10);
        private readonly string mobile = "139" + new Random().Next(10000000, 99999999);
        private readonly Form host = new Form();

        public MemberCardMenuTests()
        {
            StoreDatabase.Prepare();
            SysPara.AddSysPara("操作员ID", "00000000-0000-0000-0000-000000000001");
            SysPara.AddSysPara("操作员名称", "测试员");
            SysPara.AddSysPara("AccountId", "001");
            SysPara.AddSysPara("StoreId", StoreDatabase.Scalar("SELECT TOP 1 fchrStoreDefineID FROM StoreDefine"));
            SysPara.AddSysPara("WebServerAddress", "127.0.0.1");
            SysPara.AddSysPara("WebServerPort", "8080");
            SysPara.AddSysPara("EnableProxy", false);
            AppConfig.Instance.WebServerAddress = "127.0.0.1";
            AppConfig.Instance.WebServerPort = 8080;
            StoreDatabase.Execute("INSERT INTO VipCodeCollate (fchrVipCode, fbitUse, fchrVIPCardClassID) VALUES (@p0, 0, 'C1')", card);
        }

        public void Dispose()
        {
            host.Dispose();
            StoreDatabase.Execute("DELETE FROM VipConsumer WHERE fchrVipCards = @p0", card);
            BackOffice("DELETE FROM VIPConsumer WHERE fnarVIPCardCode = @p0", card);
            StoreDatabase.Execute("DELETE FROM VipCodeCollate WHERE fchrVipCode = @p0", card);
        }

        [Fact]
        public void NewMemberWithAFreeCardIsSaved()
        {
            // As the main window creates a VOUCHER menu row: (main window, template).
            FrmBase screen = new FrmBase(host, "档案_会员发卡");
            screen.Show();
            bool entered = false, finished = false;
            string offeredAgain = null;
            Timer timer = new Timer();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                foreach (Form form in Application.OpenForms)
                {
                    if (form.GetType().Name == "MessageBoxForm")
                    {
                        form.DialogResult = DialogResult.OK;
                        return;
                    }
                }
                foreach (Form form in Application.OpenForms)
                {
                    frmDetail detail = form as frmDetail;
                    if (detail == null || !detail.Visible) continue;
                    if (finished)
                    {
                        // The next member's entry: the card just issued is no longer found.
                        finished = false;
                        detail.BeginInvoke((MethodInvoker)delegate { offeredAgain = TypeCard(detail); detail.Close(); });
                        return;
                    }
                    if (entered) return;
                    entered = true;
                    ((IValueControl)HandleEventHelper.FindControl("fnarConsumerName", detail)).ControlValue = "王五";
                    ((IValueControl)HandleEventHelper.FindControl("fnarmobilephone", detail)).ControlValue = mobile;
                    CommandButton command = (CommandButton)HandleEventHelper.FindControl("cmdVipCode", detail);
                    // Typed and pressed outside the timer's tick, which answers the message boxes.
                    detail.BeginInvoke((MethodInvoker)delegate { TypeCard(detail); ((Button)command.GetButton(DetailCommand.Finish)).PerformClick(); finished = true; });
                    return;
                }
            };
            timer.Start();
            ((Button)HandleEventHelper.FindControl("btnIssueCard", screen)).PerformClick();
            timer.Stop();
            screen.Close();

            Assert.True(entered);
            Assert.Equal("", offeredAgain);
            object member = StoreDatabase.Scalar("SELECT fchrVipConsumerID FROM VipConsumer WHERE fchrVipCards = @p0 AND fnarConsumerName = N'王五' AND fnarMobilePhone = @p1 AND fchrVIPCardClassID = 'C1'", card, mobile);
            Assert.NotNull(member);
            Assert.Equal(member, StoreDatabase.Scalar("SELECT fchrVipConsumerID FROM VipCodeCollate WHERE fchrVipCode = @p0 AND fbitUse = 1", card));
            Assert.Equal("王五", BackOffice("SELECT fnarConsumerName FROM VIPConsumer WHERE fchrVIPConsumerID = @p0 AND fnarVIPCardCode = @p1", member, card));
            Assert.Equal("001", BackOffice("SELECT fchrAccountID FROM VIPConsumer WHERE fchrVIPConsumerID = @p0", member));
        }

        /// <summary>Types the card into the entry's card field and leaves it, which looks it up; returns the card found.</summary>
        private string TypeCard(frmDetail detail)
        {
            RefControl field = (RefControl)HandleEventHelper.FindControl("fchrVipCode", detail);
            field.TextBox.Select();
            field.TextBox.Text = card;
            ((Control)HandleEventHelper.FindControl("fnarConsumerName", detail)).Select();
            return field.ControlValue;
        }

        /// <summary>A query on the head office's database.</summary>
        private static object BackOffice(string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection("Data Source=127.0.0.1,1433;Initial Catalog=RetailBackOffice;User ID=sa;Password=RetailPos1"))
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                for (int i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i]);
                connection.Open();
                return command.ExecuteScalar();
            }
        }
    }
}
