/*
 * Factory classes that each hand out one shared discount-money calculator. A creator scans its
 * discounMoneys list for an instance of exactly its target type and returns it if found; otherwise
 * it creates, stores and returns a new one, so repeated calls yield the same object. The base
 * constructor makes the first such call, so every creator starts with one cached instance.
 */
namespace UFIDA.Retail.Discount
{
    public abstract class IDiscounMoneyCreate
    {
        public abstract IDiscounMoney CreateDiscounMoney();

        protected System.Collections.ArrayList discounMoneys = new System.Collections.ArrayList();

        /// <summary>
        /// This runs the derived override during base construction. The field initializer has
        /// already run, so the list exists, but the derived constructor body has not run yet.
        /// </summary>
        public IDiscounMoneyCreate() {
            CreateDiscounMoney();
        }

        public System.Collections.ArrayList DiscounMoneys { get { return discounMoneys; } }
    }

    /// <summary>
    /// M元减N元
    /// 达到M元，均减N元
    /// </summary>
    public class DisMoneyMNLowerLimitCreate : IDiscounMoneyCreate
    {
        public DisMoneyMNLowerLimitCreate() { }

        public override IDiscounMoney CreateDiscounMoney()
        {
            foreach (IDiscounMoney item in discounMoneys)
            {

                // The match is on the exact type, so an instance of a subclass is not reused here.
                if (item.GetType() == typeof(DisMoneyMNLowerLimit))
                {
                    return item;
                }
            }
            IDiscounMoney discountRatio = new DisMoneyMNLowerLimit();
            discounMoneys.Add(discountRatio);
            return discountRatio;
        }
    }

    public class DisMoneyMLowerLimitAddMCreate : IDiscounMoneyCreate
    {
        public DisMoneyMLowerLimitAddMCreate() { }
        public override IDiscounMoney CreateDiscounMoney()
        {
            foreach (IDiscounMoney item in discounMoneys)
            {

                if (item.GetType() == typeof(DisMoneyMLowerLimitAddM))
                {
                    return item;
                }
            }
            IDiscounMoney discountRatio = new DisMoneyMLowerLimitAddM();
            discounMoneys.Add(discountRatio);
            return discountRatio;
        }
    }

    #region 优惠金额公式抽象类
    public abstract class DiscounMoneyBase
    {
        #region 优惠金额公式通用方法

        public abstract void ItemRange();

        public void AccountOperate(
            ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo,
            ModelPreferentialQuomodo objModelPreferentialQuomodo) { }

        #endregion

    }
    #endregion
}
