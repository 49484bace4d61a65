/*
 * Checks the card reader factory. A configured RF35 reader opens, reads the card placed with
 * StandInCardReader, writes a new balance and refuses writes once closed. Without a configuration
 * nothing opens and no card number is read. The placed card is static state shared across tests,
 * so every test removes it in finally.
 */
using UFIDA.Retail.ReadCardEquipment;
using Xunit;

namespace UFIDA.Retail.Devices.Tests
{
    public class CardReaderTests
    {
        [Fact]
        public void TheConfiguredReaderReadsAndWritesTheStoredValueCard()
        {
            ReadCardEquipmentConfig config = new ReadCardEquipmentConfig();
            config.ProductType = "RF35";
            // The factory picks the reader implementation from the config's ProductType.
            IReadCardBase reader = new ReadCardBaseFactory().GetInstance(config);
            Assert.True(reader.OpenEquipment());
            // Places a writable card with ID 5A3C0911, number 8800012345 and balance 150.00.
            StandInCardReader.PlaceCard("5A3C0911", "8800012345", 150.00m, true);
            try
            {
                string scid = "", cardNum = "";
                reader.GetStoredCardNum(ref scid, ref cardNum);
                Assert.Equal("5A3C0911", scid);
                Assert.Equal("8800012345", cardNum);
                Assert.Equal(150.00m, reader.GetStoredCardMoney());
                Assert.True(reader.CanWrite);
                // The new balance 120.50 reaches the card itself, which CardMoney shows.
                Assert.True(reader.SetStoredCardMoney(120.50m));
                Assert.Equal(120.50m, StandInCardReader.CardMoney);

                reader.CloseAllEuipment();
                Assert.False(reader.IsOpen());
                // After CloseAllEuipment the reader reports closed, and a write then fails instead
                // of changing the card.
                Assert.False(reader.SetStoredCardMoney(0m));
            }
            finally
            {
                StandInCardReader.RemoveCard();
            }
        }

        [Fact]
        public void WithoutAConfiguredReaderNothingOpensAndNoCardIsRead()
        {
            // With no configuration given, the reader the factory returns cannot open.
            IReadCardBase reader = new ReadCardBaseFactory().GetInstance();
            StandInCardReader.PlaceCard("5A3C0911", "8800012345", 150.00m, true);
            try
            {
                Assert.False(reader.OpenEquipment());
                string scid = "", cardNum = "";
                // A card is present, yet the number stays empty because the reader never opened.
                reader.GetStoredCardNum(ref scid, ref cardNum);
                Assert.Equal("", cardNum);
                Assert.False(reader.CanWrite);
            }
            finally
            {
                StandInCardReader.RemoveCard();
            }
        }
    }
}
