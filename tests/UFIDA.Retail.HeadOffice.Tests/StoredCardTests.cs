/*
 * Drives the head office's StoredCard handler with a card of one fresh account that starts at a
 * balance of 100, then reads the card's rows back to check each change. Movement builds the
 * request body for a top-up (type 1) or a payment (type 2), and Balance reads the stored amount.
 * Each test traces the balance through its calls: 100 + 50 − 30 = 120, a refused payment of 130
 * leaving 100, and a card change moving the balance to a new card. Dispose removes the card's
 * records, its org row, the card and the store, child rows first.
 */
using System;
using Xunit;

namespace UFIDA.Retail.HeadOffice.Tests
{
    /// <summary>
    /// Handler StoredCard through the store's client, with the requests its card screens build:
    /// a top-up as the recharge voucher sends it (&lt;Root type="17"&gt;), a payment as the
    /// collection sends it (&lt;Root&gt;&lt;data&gt;... fintType 2).
    /// </summary>
    public class StoredCardTests : IDisposable
    {
        private readonly string account = Guid.NewGuid().ToString();
        private readonly string store = Guid.NewGuid().ToString();
        private readonly string card = Guid.NewGuid().ToString();
        /// <summary>
        /// A card code unique to this instance: "T" followed by the first 12 hex digits of a GUID.
        /// </summary>
        private readonly string code = "T" + Guid.NewGuid().ToString("N").Substring(0, 12);

        public StoredCardTests()
        {
            HeadOffice.Execute("INSERT INTO StoreDefine (fchrStoreDefineID, fchrAccountID, fchrStoreCode, fchrStoreName, fbitUsed) VALUES (@id, @account, 'S01', 'Store', 1)", "@id", store, "@account", account);
            HeadOffice.Execute("INSERT INTO StoredCard (fchrStoredCardID, fchrAccountID, fchrStoredCardCode, flotAmount, flotDiscount, fintState, fbitIsStop, fbitNoused, fbitUE) VALUES (@id, @account, @code, 100, 0, 1, 0, 0, 0)",
                "@id", card, "@account", account, "@code", code);
            HeadOffice.Execute("INSERT INTO StoredCardOrg (fchrStoredCardID, fchrAccountID) VALUES (@id, @account)", "@id", card, "@account", account);
        }

        public void Dispose()
        {
            HeadOffice.Execute("DELETE FROM StoredCardRecord WHERE fchrStoredCardID = @id", "@id", card);
            HeadOffice.Execute("DELETE FROM StoredCardOrg WHERE fchrStoredCardID = @id", "@id", card);
            HeadOffice.Execute("DELETE FROM StoredCard WHERE fchrStoredCardID = @id", "@id", card);
            HeadOffice.Execute("DELETE FROM StoreDefine WHERE fchrStoreDefineID = @id", "@id", store);
        }

        /// <summary>
        /// Each call passes its own gatheringDetail ID ("G1", "G2" and so on, plus the card ID), so
        /// the movements of one test carry different detail IDs; the amount is sent both as
        /// flotAmount and as flotRealAmount.
        /// </summary>
        private string Movement(int type, decimal amount, string gatheringDetail)
        {
            return "<data><Filter>" + HeadOffice.Filter("fintType", type) + HeadOffice.Filter("fchrStoredCode", code) + HeadOffice.Filter("fchrStoreDefineID", store)
                + HeadOffice.Filter("flotAmount", amount) + HeadOffice.Filter("fchrOperator", "cashier") + HeadOffice.Filter("fchrGatheringVouchDetailID", gatheringDetail)
                + HeadOffice.Filter("flotRealAmount", amount) + HeadOffice.Filter("fchrMaker", "cashier") + HeadOffice.Filter("Language", "zh-CN") + "</Filter></data>";
        }

        private decimal Balance()
        {
            return Convert.ToDecimal(HeadOffice.Scalar("SELECT flotAmount FROM StoredCard WHERE fchrStoredCardID = @id", "@id", card));
        }

        [Fact]
        public void ATopUpAndAPaymentMoveTheBalance()
        {
            // A top-up of 50 sent inside the Root wrapper with type 17; Error returning null is
            // what the test takes as success.
            Assert.Null(HeadOffice.Error(HeadOffice.Call("StoredCard", "<Root type=\"17\">" + Movement(1, 50m, "G1" + card) + "</Root>", true)));
            Assert.Equal(150m, Balance());

            Assert.Null(HeadOffice.Error(HeadOffice.Call("StoredCard", "<Root>" + Movement(2, 30m, "G2" + card) + "</Root>", true)));
            Assert.Equal(120m, Balance());
            // One StoredCardRecord row is expected per accepted movement: the top-up and the
            // payment.
            Assert.Equal(2, Convert.ToInt32(HeadOffice.Scalar("SELECT COUNT(*) FROM StoredCardRecord WHERE fchrStoredCardID = @id", "@id", card)));
            // After the movements the card row must carry a value in fchrCryString.
            Assert.NotNull(HeadOffice.Scalar("SELECT fchrCryString FROM StoredCard WHERE fchrStoredCardID = @id", "@id", card));
        }

        // MethodID 6, as the card change screen sends it: the new card takes the old card's balance.
        [Fact]
        public void AChangedCardHandsItsBalanceToTheNewCard()
        {
            string newCard = Guid.NewGuid().ToString();
            string newCode = code + "N";
            // The new card starts at 20, so the transfer shows as a sum: 20 + the old card's 100 =
            // 120.
            HeadOffice.Execute("INSERT INTO StoredCard (fchrStoredCardID, fchrAccountID, fchrStoredCardCode, flotAmount, flotDiscount, fintState, fbitIsStop, fbitNoused, fbitUE) VALUES (@id, @account, @code, 20, 0, 1, 0, 0, 0)",
                "@id", newCard, "@account", account, "@code", newCode);
            // The finally block removes the new card and the operating-log rows of both cards,
            // which Dispose does not cover.
            try
            {
                string request = "<data><Filter>" + HeadOffice.Filter("fintType", 6) + HeadOffice.Filter("fchrStoredCardID", card) + HeadOffice.Filter("fchrStoredCardNewID", newCard)
                    + HeadOffice.Filter("fchrStoredCode", code) + HeadOffice.Filter("fchrNewStoredCode", newCode) + HeadOffice.Filter("fchrChangeType", 3)
                    + HeadOffice.Filter("fchrVIPClassID", "") + HeadOffice.Filter("fchrOperator", "cashier") + HeadOffice.Filter("fchrStoreDefineID", store)
                    + HeadOffice.Filter("flotRealAmount", 100) + HeadOffice.Filter("Language", "zh-CN") + "</Filter></data>";
                Assert.Null(HeadOffice.Error(HeadOffice.Call("StoredCard", request, true)));

                Assert.Equal(120m, Convert.ToDecimal(HeadOffice.Scalar("SELECT flotAmount FROM StoredCard WHERE fchrStoredCardID = @id", "@id", newCard)));
                Assert.Equal(0m, Balance());
                // The emptied old card now refuses a payment of 10, and the error must contain the
                // expected text.
                Assert.Contains("已停用", HeadOffice.Error(HeadOffice.Call("StoredCard", "<Root>" + Movement(2, 10m, "G4" + card) + "</Root>", true)));
            }
            finally
            {
                HeadOffice.Execute("DELETE FROM StoredCardOperatingLog WHERE fchrStoredCardID IN (@id, @new)", "@id", card, "@new", newCard);
                HeadOffice.Execute("DELETE FROM StoredCard WHERE fchrStoredCardID = @id", "@id", newCard);
            }
        }

        [Fact]
        public void APaymentBeyondTheBalanceIsRefused()
        {
            // 130 exceeds the balance of 100, so the handler must answer with an error and leave
            // the balance untouched.
            Assert.Contains("余额不足", HeadOffice.Error(HeadOffice.Call("StoredCard", "<Root>" + Movement(2, 130m, "G3" + card) + "</Root>", true)));
            Assert.Equal(100m, Balance());
        }
    }
}
