/*
 * Creator that returns a single shared DiscounRatio. It reuses an instance of exactly that type
 * from the inherited preferentialQuomods list, or creates and stores one on the first call.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 折扣
    /// 打折商品一律折扣
    /// </summary>
    public class DiscounRatioCreate : IPreferentialQuomodoCreate
    {
        public DiscounRatioCreate() { }

        public override IPreferentialQuomodo CreatePreferentialQuomodo()
        {
            foreach (IPreferentialQuomodo item in preferentialQuomods)
            {

                if (item.GetType() == typeof(DiscounRatio))
                {
                    return item;
                }
            }
            IPreferentialQuomodo discountRatio = new DiscounRatio();
            preferentialQuomods.Add(discountRatio);
            return discountRatio;
        }
    }
}
