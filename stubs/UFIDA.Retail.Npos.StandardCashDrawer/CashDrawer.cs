// Stand-in for the standard cash drawer driver (a drawer kicked open through the receipt printer).
// There is no drawer here: each opening is counted, so it can be seen that the program opened it.
// Built into UFIDA.Retail.NPos.DeviceManager; DeviceConfig.xml names it as a cashDrawer.
namespace UFIDA.Retail.Npos.StandardCashDrawer
{
    public class CashDrawer : UFIDA.Retail.NPos.ICashDrawerControl
    {
        private int openCount;

        public void openDrawer()
        {
            openCount++;
        }

        /// <summary>How many times the drawer has been opened.</summary>
        public int OpenCount
        {
            get { return openCount; }
        }
    }
}
