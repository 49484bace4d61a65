/*
 * Returns a single DisRatioMLowerLimit per factory. It scans the inherited discounRatios list
 * first and creates and registers a new instance only when none of exactly that type exists.
 */
namespace UFIDA.Retail.Discount
{
	/// <summary>
	/// DisRatioMLowerLimitCreate 的摘要说明。
	/// </summary>
	public class DisRatioMLowerLimitCreate : IDiscounRatioCreate
	{
		public DisRatioMLowerLimitCreate()
		{
		}

        public override IDiscounRatio CreateDiscounRatio()
        {
            foreach (IDiscounRatio iDisRatio in this.discounRatios)
            {
                // Exact runtime-type match; subclasses are ignored.
                if (iDisRatio.GetType() == typeof(DisRatioMLowerLimit))
                {
                    return iDisRatio;
                }
            }
            IDiscounRatio iNewDisRatio = new DisRatioMLowerLimit();
            this.discounRatios.Add(iNewDisRatio);
            return iNewDisRatio;
        }
	}
}
