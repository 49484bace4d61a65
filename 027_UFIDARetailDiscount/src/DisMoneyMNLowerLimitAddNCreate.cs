/*
 * Hands out one shared DisMoneyMNLowerLimitAddN per inherited discounMoneys list. It reuses the
 * cached instance when present, and otherwise creates and stores one.
 */
namespace UFIDA.Retail.Discount
{
	/// <summary>
	/// Description of DisMoneyMNLowerLimitAddNCreate.
	/// </summary>
	public class DisMoneyMNLowerLimitAddNCreate : IDiscounMoneyCreate
	{
		public DisMoneyMNLowerLimitAddNCreate()
		{
		}
		#region 空间分配
		/// <summary>
		/// 空间分配
		/// </summary>
		/// <returns></returns>
		public override IDiscounMoney CreateDiscounMoney()
		{
			foreach ( IDiscounMoney obj in discounMoneys )
			{
				// The exact type is compared, so an instance of a derived class in the list would
				// not be reused.
				if ( obj.GetType() == typeof( DisMoneyMNLowerLimitAddN ) ) return obj;
			}
			IDiscounMoney temp = new DisMoneyMNLowerLimitAddN();
			discounMoneys.Add( temp );
			return temp;
		}
		#endregion
	}
}
