/*
 * Returns one shared LarMNLowerLimitAddMN for the inherited largesses list: CreateLargess returns
 * the first entry of that exact type, or else constructs one, adds it to the list and returns it,
 * so repeated calls reuse the same instance.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 满N赠送作业类的生产者
    /// </summary>
    public class LarMNLowerLimitAddMNCreate : ILargessCreate
    {
        public LarMNLowerLimitAddMNCreate()
        {
        }

        /// <summary>
        /// 数据库中是否存在这样的情景折扣,如果存在的情况下说明那种促销方式已经创建了
        /// 则直接从集合列表中取出来返回
        /// 否则就必须创建一个返回
        /// </summary>
        /// <returns></returns>
        public override ILargess CreateLargess()
        {

            /*
             *判断集合列表中是否存在当前的促销方式对象 如果有的话就直接 返回 否则 创建
             **/
            foreach (ILargess item in largesses)
            {

                // Exact runtime type comparison; an instance of a derived type does not match.
                if (item.GetType() == typeof(LarMNLowerLimitAddMN))
                {
                    return item;
                }
            }

            ILargess objLargess = new LarMNLowerLimitAddMN();
            largesses.Add(objLargess);
            return objLargess;
        }
    }
}
