/*
 * Factory that hands out one shared LarNLowerLimitAddN instance from the inherited largesses list,
 * creating it and adding it to the list only on the first request.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 满N件赠品，每增加N件再赠（累进）：创建类
    /// </summary>
    public class LarNLowerLimitAddNCreate : ILargessCreate
    {
        public LarNLowerLimitAddNCreate()
        {
        }

        public override ILargess CreateLargess()
        {
            foreach (ILargess objLargess in largesses)
            {
                // The exact type is compared, so an instance of a derived class in the list is not
                // reused.
                if (objLargess.GetType() == typeof(LarNLowerLimitAddN))
                {
                    return objLargess;
                }
            }
            ILargess obj = new LarNLowerLimitAddN();
            largesses.Add(obj);
            return obj;
        }
    }
}
