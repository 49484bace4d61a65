/*
 * Hands out one shared ModifyUnitPrice from the inherited discounts list. It reuses an existing
 * instance of that exact type, or creates one and stores it for later calls.
 */
namespace UFIDA.Retail.Discount
{
	/// <summary>
	/// Description of ModifyUnitPriceCreate.
	/// </summary>
	public class ModifyUnitPriceCreate:IDiscountCreate
	{
		public ModifyUnitPriceCreate()
		{
		}
		#region
		/// <summary>
		/// 空间分配
		/// </summary>
		/// <returns></returns>
		public override IDiscount CreateDiscount()
		{
			foreach( IDiscount obj in discounts )
			{
				if( obj.GetType() == typeof( ModifyUnitPrice) ) return obj;
			}
            IDiscount temp = new ModifyUnitPrice();
			discounts.Add( temp );
			return temp;
        }
        #endregion
	}
}
