/*
 * Returns one shared SceneDiscount for the inherited discounts list: CreateDiscount returns the
 * first entry of that exact type, or else creates one, adds it to the list and returns it, so
 * later calls return that same object.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 情景折扣作业类的生产者
    /// </summary>
    public class SceneDiscountCreate : IDiscountCreate
    {
        public SceneDiscountCreate()
        {
        }
        /// <summary>
        /// 数据库中是否存在这样的情景折扣,如果存在的情况下说明那种促销方式已经创建了
        /// 则直接从集合列表中取出来返回
        /// 否则就必须创建一个返回
        /// </summary>
        /// <returns></returns>
        public override IDiscount CreateDiscount()
        {
            /*
             *判断集合列表中是否存在当前的促销方式对象 如果有的话就直接 返回 否则 创建
             **/
            foreach (IDiscount item in discounts)
            {

                // The comparison is on the exact runtime type, so an instance of a derived type is
                // not picked up.
                if (item.GetType() == typeof(SceneDiscount))
                {
                    return item;
                }
            }

            IDiscount objDiscount = new SceneDiscount();
            discounts.Add(objDiscount);
            return objDiscount;
        }
    }
}
