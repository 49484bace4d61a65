/*
 * Hands out one shared EffaceMoney from the inherited discounts list. It returns the existing
 * instance of that exact type, or creates one and adds it to the list.
 */
namespace UFIDA.Retail.Discount
{
	/// <summary>
	/// Description of EffaceMoneyCreate.
	/// </summary>
	public class EffaceMoneyCreate:IDiscountCreate
	{
		public EffaceMoneyCreate()
		{
		}
		#region 空间分配
		/// <summary>
		/// 空间分配
		/// </summary>
		/// <returns></returns>
		public override IDiscount CreateDiscount()
		{
			foreach ( IDiscount obj in discounts )
			{
				if ( obj.GetType() == typeof( EffaceMoney ) ) return obj;
			}
			IDiscount temp = new EffaceMoney();
			discounts.Add( temp );
			return temp;
		}
        #endregion
	}
}
