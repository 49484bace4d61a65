/*
 * Returns one shared DisMoneyNLowerLimitAddN from the inherited discounMoneys list. A new instance
 * is created and added only when no element has exactly that runtime type.
 */
namespace UFIDA.Retail.Discount
{
    public class DisMoneyNLowerLimitAddNCreate : IDiscounMoneyCreate
    {
        public DisMoneyNLowerLimitAddNCreate()
        {
        }

        #region 让子类来实现
        public override IDiscounMoney CreateDiscounMoney()
        {
            foreach (IDiscounMoney iDisMoney in this.discounMoneys)
            {
                // The test is an exact type comparison, so an instance of a derived class does not
                // count as a match.
                if (iDisMoney.GetType() == typeof(DisMoneyNLowerLimitAddN))
                {
                    return iDisMoney;
                }
            }
            IDiscounMoney iNewDisMoney = new DisMoneyNLowerLimitAddN();
            this.discounMoneys.Add(iNewDisMoney);
            return iNewDisMoney;
        }

        #endregion
    }
}
