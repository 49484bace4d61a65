/*
 * Factory that keeps a single LarMNLowerLimit in the inherited list: CreateLargess returns the
 * entry whose exact type matches and adds one only when none exists.
 */
namespace UFIDA.Retail.Discount
{
    public class LarMNLowerLimitCreate : ILargessCreate
    {
        public LarMNLowerLimitCreate()
            : base()
        {
        }

        public override ILargess CreateLargess()
        {
            foreach (ILargess largess in largesses)
            {
                if (largess.GetType() == typeof(LarMNLowerLimit))
                {
                    return largess;
                }
            }
            ILargess MNLargess = new LarMNLowerLimit();
            largesses.Add(MNLargess);
            return MNLargess;
        }
    }
}
