/*
 * Factory keeping a single DisRatioMNLowerLimit object per inherited DiscounRatios collection:
 * CreateDiscounRatio returns the first entry of exactly that type, or creates, registers and
 * returns a new one when none is there.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 买N件打X折或买N件n折
    /// </summary>
    public class DisRatioMNLowerLimitCreate : IDiscounRatioCreate
    {
        public DisRatioMNLowerLimitCreate() { }

        public override IDiscounRatio CreateDiscounRatio()
        {
            IDiscounRatio objIDiscounRatio = null;
            foreach (IDiscounRatio objT in DiscounRatios)
            {
                if (objT.GetType() == typeof(DisRatioMNLowerLimit))
                {
                    objIDiscounRatio = objT;
                    return objIDiscounRatio;
                }
            }
            objIDiscounRatio = new DisRatioMNLowerLimit();
            DiscounRatios.Add(objIDiscounRatio);
            return objIDiscounRatio;
        }
    }
}
