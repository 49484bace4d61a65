/*
 * Factory holding one LarMNLowerLimitAddN per inherited largesses collection: CreateLargess reuses
 * the first entry of exactly that type, or creates one, adds it and returns it.
 */
namespace UFIDA.Retail.Discount
{
    //买满下限后每增加N件赠送赠品工厂
    public class LarMNLowerLimitAddNCreate : ILargessCreate
    {
        public LarMNLowerLimitAddNCreate() { }

        public override ILargess CreateLargess()
        {
            ILargess objILargess = null;
            foreach (ILargess objT in largesses)
            {
                if (objT.GetType() == typeof(LarMNLowerLimitAddN))
                {
                    objILargess = objT;
                    return objILargess;
                }
            }
            objILargess = new LarMNLowerLimitAddN();
            largesses.Add(objILargess);
            return objILargess;
        }
    }
}
