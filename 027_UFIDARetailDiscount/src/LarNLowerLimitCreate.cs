/*
 * Factory that keeps a single LarNLowerLimit in the inherited list: CreateLargess returns the
 * entry whose exact type matches and adds one only when none exists.
 */
namespace UFIDA.Retail.Discount
{
    public class LarNLowerLimitCreate : ILargessCreate
    {
        public LarNLowerLimitCreate()
            : base()
        {
            
        }

        public override ILargess CreateLargess()
        {
            foreach (ILargess largess in largesses)
            {
                if (largess.GetType() == typeof(LarNLowerLimit))
                { 
                    return largess;
                }
            }
            ILargess NLargess = new LarNLowerLimit();
            largesses.Add(NLargess);
            return NLargess;
        }
    }
}
