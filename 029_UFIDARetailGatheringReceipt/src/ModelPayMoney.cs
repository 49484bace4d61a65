/*
 * Holds the four money figures of one payment as plain read/write doubles: amount received, gift
 * voucher amount, change and total. Nothing here checks or derives any value, so setting one never
 * updates another and callers must keep them consistent.
 */
using System.Windows.Forms;

//收款流水账
namespace UFIDA.Retail.GatheringReceipt
{
	public class ModelPayMoney
	{
        private double flotGatheringMoney;
        private double flotGiftTokenMoney;
	    private double flotChangeMoney;
	    private double flotMoneyTotal;

	    //实收金额
	    public double GatheringMoney
	    {
            get { return flotGatheringMoney; }
            set { flotGatheringMoney = value; }
        }

        //礼品券金额
        public double GiftTokenMoney
        {
            get { return flotGiftTokenMoney; }
            set { flotGiftTokenMoney = value; }
        }

        //找零金额
        public double ChangeMoney
        {
            get { return flotChangeMoney; }
            set { flotChangeMoney = value; }
        }

        //收款金额
        public double MoneyTotal
        {
            get { return flotMoneyTotal; }
            set { flotMoneyTotal = value; }
        }
    }
}
