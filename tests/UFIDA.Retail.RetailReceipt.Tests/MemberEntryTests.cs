/*
 * Tests member lookup on the sale screen when members' points are kept online. xUnit builds a new
 * instance for each test, so the constructor and Dispose bracket every run. The constructor loads
 * the store's settings, switches online points on, and points the web server settings at this
 * machine on port 8080. It then inserts a member whose new card exists only in RetailBackOffice.
 * The test types that card into frmVipCardCode, checks that the online path found the member, and
 * Dispose deletes the member.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.GatheringReceipt.Tests;
using Xunit;

namespace UFIDA.Retail.RetailReceipt.Tests
{
    /// <summary>
    /// The sale screen's member entry (F8, frmVipCardCode) with the members' points kept online: a card the store
    /// does not know is looked up at the head office (stubs/Xsp4/start and its database) and its member shown.
    /// </summary>
    public sealed class MemberEntryTests : IDisposable
    {
        private const string Store = "Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1";
        private const string BackOffice = "Data Source=127.0.0.1,1433;Initial Catalog=RetailBackOffice;User ID=sa;Password=RetailPos1";
        /// <summary>
        /// A new member id and card for each instance, so the rows never collide with leftovers
        /// from an earlier run.
        /// </summary>
        private readonly string member = Guid.NewGuid().ToString();
        /// <summary>
        /// "V" plus ten hex characters of a GUID.
        /// </summary>
        private readonly string card = "V" + Guid.NewGuid().ToString("N").Substring(0, 10);

        public MemberEntryTests()
        {
            SysPara.AddSysPara("SysConn", Store);
            SysPara.AddSysPara("DataPath", Path.Combine(Path.GetFullPath(Path.Combine(Application.StartupPath, "..")), "Data"));
            SysPara.AddSysPara("UICultureName", "zh-CN");
            SysPara.LoadStoreDefine();
            SysPara.LoadSetting();
            // The parameter 会员积分在线 switched on, as the parameters screen saves it.
            SysPara.AddSysPara("VipPointOnLine", "1");
            // The web server address is set both in AppConfig and in SysPara, so the online lookup
            // finds it whichever one it reads.
            AppConfig.Instance.WebServerAddress = "127.0.0.1";
            AppConfig.Instance.WebServerPort = 8080;
            SysPara.AddSysPara("WebServerAddress", "127.0.0.1");
            SysPara.AddSysPara("WebServerPort", "8080");
            SysPara.AddSysPara("EnableProxy", false);
            // Inserted into the head office database only. @p1 fills both the consumer code and
            // the card code.
            BackOfficeExecute("INSERT INTO VIPConsumer (fchrVIPConsumerID, fnarConsumerCode, fnarConsumerName, fnarVIPCardCode, flotInitialTotal, fintTotal) VALUES (@p0, @p1, N'韩梅梅', @p1, 40, 2)", member, card);
        }

        public void Dispose()
        {
            // Only the head office row needs removing, because the constructor writes nothing to
            // the store database.
            BackOfficeExecute("DELETE FROM VIPConsumer WHERE fchrVIPConsumerID = @p0", member);
        }

        private static void BackOfficeExecute(string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(BackOffice))
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                // Parameters are named by position, @p0 and @p1, as in the SQL above.
                for (int i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i]);
                connection.Open();
                command.ExecuteNonQuery();
            }
        }

        [Fact]
        public void ACardOnlyTheHeadOfficeKnowsFindsItsMember()
        {
            // Dialogs collects the message texts shown while it is alive. They serve as the
            // failure message if the lookup returns false.
            using (Dialogs dialogs = new Dialogs())
            using (frmVipCardCode entry = new frmVipCardCode())
            {
                ((UTextInfo)entry.Controls.Find("txtVIPCard", true)[0]).ControlValue = card;

                // The card is set through ControlValue before the check, so CheckVipCode reads it
                // as if it had been typed.
                Assert.True(entry.CheckVipCode(false), string.Join(" ", dialogs.Messages));

                // VipOnLine being true shows that the member came from the online path rather than
                // the store's own tables.
                Assert.True(VipOperate.VipOnLine);
                // The id is read from the first row of the first table that the lookup filled.
                Assert.Equal(member, VipOperate.dsVipInfo.Tables[0].Rows[0]["fchrvipconsumerid"]);
                Assert.Equal("韩梅梅", ((UTextInfo)entry.Controls.Find("txtConsumerName", true)[0]).ControlValue);
            }
        }
    }
}
