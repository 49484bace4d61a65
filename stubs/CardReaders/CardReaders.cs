// Stand-in for the card reader drivers that ReadCardCommon creates by model (S8, RF35, RD-EB,
// ZK-8000-2). There is no reader hardware here: the card lying on the reader is the one that
// PlaceCard put there (a test's own call), and nothing else; without one the reader reads no card.
// Compiled into UFIDA.Retail.ReadCardEquipment, where ReadCardCommon names these classes.
namespace UFIDA.Retail.ReadCardEquipment
{
    public abstract class StandInCardReader : IReadCardCommon
    {
        private static string cardScid = string.Empty;
        private static string cardNum = string.Empty;
        private static decimal cardMoney;
        private static string cardPassword = string.Empty;
        private static bool cardWritable;
        private bool isOpen;

        protected StandInCardReader(ReadCardEquipmentConfig config)
        {
        }

        /// <summary>Lays a card on the reader: its chip ID, card number, balance and whether it is writable.</summary>
        public static void PlaceCard(string scid, string cardNumber, decimal money, bool writable)
        {
            cardScid = scid;
            cardNum = cardNumber;
            cardMoney = money;
            cardWritable = writable;
            cardPassword = string.Empty;
        }

        /// <summary>Takes the card off the reader.</summary>
        public static void RemoveCard()
        {
            PlaceCard(string.Empty, string.Empty, 0, false);
        }

        /// <summary>The balance stored on the card.</summary>
        public static decimal CardMoney
        {
            get { return cardMoney; }
        }

        /// <summary>The password stored on the card.</summary>
        public static string CardPassword
        {
            get { return cardPassword; }
        }

        private static bool HasCard
        {
            get { return cardNum.Length > 0; }
        }

        public bool OpenEquipment()
        {
            isOpen = true;
            return true;
        }

        public void CloseAllEuipment()
        {
            isOpen = false;
        }

        public bool IsOpen()
        {
            return isOpen;
        }

        public void GetStoredCardNum(ref string scid, ref string cardNumber)
        {
            if (isOpen && HasCard)
            {
                scid = cardScid;
                cardNumber = cardNum;
            }
        }

        public decimal GetStoredCardMoney()
        {
            return isOpen && HasCard ? cardMoney : -1;
        }

        public bool SetStoredCardMoney(decimal money)
        {
            if (!CanWrite)
            {
                return false;
            }
            cardMoney = money;
            return true;
        }

        public bool SetStoredCardPassword(string password)
        {
            if (!CanWrite)
            {
                return false;
            }
            cardPassword = password;
            return true;
        }

        public void Equipmentbeep(int time)
        {
        }

        public bool CanWrite
        {
            get { return isOpen && HasCard && cardWritable; }
        }
    }

    public class S8Equipment : StandInCardReader
    {
        public S8Equipment(ReadCardEquipmentConfig config) : base(config) { }
    }

    public class RF35Equipment : StandInCardReader
    {
        public RF35Equipment(ReadCardEquipmentConfig config) : base(config) { }
    }

    public class RDEBEquipment : StandInCardReader
    {
        public RDEBEquipment(ReadCardEquipmentConfig config) : base(config) { }
    }

    public class S70Equipment : StandInCardReader
    {
        public S70Equipment(ReadCardEquipmentConfig config) : base(config) { }
    }
}
