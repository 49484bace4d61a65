/*
 * Works as a reuse-or-create factory. CreateDiscount returns the ModifyQuantity already in the
 * inherited discounts list, or creates one, adds it and returns it.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// ModifyQuantityCreate 的摘要说明。
    /// </summary>
    public class ModifyQuantityCreate:IDiscountCreate
    {
        public ModifyQuantityCreate()
        {
        }
        public override IDiscount CreateDiscount()
        {
            foreach (IDiscount iDiscount in this.discounts)
            {
                // Only an object of exactly type ModifyQuantity is reused; derived types are
                // skipped.
                if (iDiscount.GetType() == typeof(ModifyQuantity))
                {
                    return iDiscount;
                }
            }
            IDiscount iNewDiscount = new ModifyQuantity();
            this.discounts.Add(iNewDiscount);
            return iNewDiscount;
        }
    }
}
