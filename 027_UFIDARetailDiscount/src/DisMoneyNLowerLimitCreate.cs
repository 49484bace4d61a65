/*
 * Works as a cached factory. CreateDiscounMoney hands back the DisMoneyNLowerLimit already held in
 * the inherited discounMoneys list, and only when there is none does it construct one, store it
 * and return it.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 差价存取分支: 满N元半倍(N起不包括)立减X元创建
    /// </summary>
    public class DisMoneyNLowerLimitCreate : IDiscounMoneyCreate
    {

        public DisMoneyNLowerLimitCreate()
        {
        }

        #region 让子类来实现
       
        public override IDiscounMoney CreateDiscounMoney()
        {
            foreach (IDiscounMoney iDisMoney in this.discounMoneys)
            {
                // GetType equality rather than "is", so only an object of exactly this class is
                // reused.
                if (iDisMoney.GetType() == typeof(DisMoneyNLowerLimit))
                {
                    return iDisMoney;
                }
            }
            IDiscounMoney iNewDisMoney = new DisMoneyNLowerLimit();
            this.discounMoneys.Add(iNewDisMoney);
            return iNewDisMoney;
        }

        #endregion
    }
}
