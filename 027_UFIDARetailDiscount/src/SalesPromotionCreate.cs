/*
 * Hands out one shared SalesPromotion from the inherited discounts list. It creates and stores one
 * only when no object of that exact type is present.
 */
namespace UFIDA.Retail.Discount
{
	/// <summary>
	/// Description of SalesPromotionCreate.
	/// </summary>
	public class SalesPromotionCreate:IDiscountCreate
	{
		public SalesPromotionCreate()
		{
		}
		
		#region IDiscountCreate 成员
        public override IDiscount CreateDiscount()
		{
            foreach(IDiscount t in discounts )
			{
				if( t.GetType() == typeof( SalesPromotion ) ) return t;
			}
			IDiscount d = new SalesPromotion();
			discounts.Add( d );
            return d;
        }
		#endregion
	}
}
