/*
 * Inserts one gift token under a fresh account, marked sold with fintState 0, and spends it
 * through SNOnlineOperator.SetSNStatus. The test checks that the state becomes 1, then that a
 * second use fails with an error naming the token's code. Dispose deletes every token of the
 * account.
 */
using System;
using System.Data;
using UFIDA.Retail.Business.Common;
using Xunit;

namespace UFIDA.Retail.HeadOffice.Tests
{
    /// <summary>Handler SN through the store's SNOnlineOperator: a sold gift token is taken in payment once.</summary>
    public class GiftTokenTests : IDisposable
    {
        private readonly string account = Guid.NewGuid().ToString();
        private readonly string store = Guid.NewGuid().ToString();
        private readonly string item = Guid.NewGuid().ToString();
        /// <summary>
        /// "GT" plus 10 hex digits gives each test instance its own token code.
        /// </summary>
        private readonly string code = "GT" + Guid.NewGuid().ToString("N").Substring(0, 10);

        public GiftTokenTests()
        {
            HeadOffice.Execute("INSERT INTO GiftToken (fchrGiftTokenID, fchrAccountID, fchrItemID, fchrGiftTokenCode, flotAmount, fbitSaled, fintState) VALUES (@id, @account, @item, @code, 50, 1, 0)",
                "@id", Guid.NewGuid().ToString(), "@account", account, "@item", item, "@code", code);
        }

        public void Dispose()
        {
            HeadOffice.Execute("DELETE FROM GiftToken WHERE fchrAccountID = @account", "@account", account);
        }

        /// <summary>
        /// Each call builds a new one-row table with the same item, code and an fbitSN of false, so
        /// both uses send the same token.
        /// </summary>
        private DataTable Tokens()
        {
            DataTable tokens = new DataTable();
            tokens.Columns.Add("fchrItemID");
            tokens.Columns.Add("fchrGiftTokenCode");
            tokens.Columns.Add("fbitSN", typeof(bool));
            tokens.Rows.Add(item, code, false);
            return tokens;
        }

        [Fact]
        public void ATokenIsUsedOnce()
        {
            string error = "";
            // error is the assertion message, so a refusal shows the handler's text.
            Assert.True(SNOnlineOperator.SetSNStatus(SNOperationType.Use, account, store, DateTime.Now, Tokens(), ref error, null), error);
            Assert.Equal(1, Convert.ToInt32(HeadOffice.Scalar("SELECT fintState FROM GiftToken WHERE fchrGiftTokenCode = @code", "@code", code)));

            Assert.False(SNOnlineOperator.SetSNStatus(SNOperationType.Use, account, store, DateTime.Now, Tokens(), ref error, null));
            // The expected text embeds the code, which proves it was this token that was refused.
            Assert.Equal("礼券号" + code + "已使用！", error);
        }
    }
}
