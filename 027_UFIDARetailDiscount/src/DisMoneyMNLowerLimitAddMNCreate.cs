/*
 * Returns one shared DisMoneyMNLowerLimitAddMN for the inherited discounMoneys list:
 * CreateDiscounMoney returns the first entry of that exact type, or else builds one, appends it
 * and returns it, so later calls get the same object.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 满N减作业类的生产工厂
    /// </summary>
    public class DisMoneyMNLowerLimitAddMNCreate : IDiscounMoneyCreate
    {
        public DisMoneyMNLowerLimitAddMNCreate()
        {
        }

        /// <summary>
        /// 数据库中是否存在这样的情景折扣,如果存在的情况下说明那种促销方式已经创建了
        /// 则直接从集合列表中取出来返回
        /// 否则就必须创建一个返回
        /// </summary>
        /// <returns></returns>
        public override IDiscounMoney CreateDiscounMoney()
        {
            /*
            *判断集合列表中是否存在当前的促销方式对象 如果有的话就直接 返回 否则 创建
            **/
            foreach (IDiscounMoney item in discounMoneys)
            {

                // The match is on the exact runtime type, so an instance of a derived type is not
                // reused.
                if (item.GetType() == typeof(DisMoneyMNLowerLimitAddMN))
                {
                    return item;
                }
            }
            IDiscounMoney objDisMoney = new DisMoneyMNLowerLimitAddMN();
            discounMoneys.Add(objDisMoney);
            return objDisMoney;
        }
    }
}
