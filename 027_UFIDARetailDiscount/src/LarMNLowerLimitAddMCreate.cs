/*
 * Factory that keeps a single LarMNLowerLimitAddM in the inherited list: CreateLargess returns the
 * entry whose exact type matches and adds a new one only when none is present.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 满M减N送舒适券N倍（累进）
    /// </summary>
    public class LarMNLowerLimitAddMCreate : ILargessCreate
    {
        public LarMNLowerLimitAddMCreate()
            : base()
        {
        }

        public override ILargess CreateLargess()
        {
            foreach (ILargess largess in largesses)
            {
                if (largess.GetType() == typeof(LarMNLowerLimitAddM))
                {
                    return largess;
                }
            }
            ILargess MLargess = new LarMNLowerLimitAddM();
            largesses.Add(MLargess);
            return MLargess;
        }
    }
}
