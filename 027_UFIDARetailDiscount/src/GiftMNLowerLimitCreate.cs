/*
 * Hands out one shared GiftMNLowerLimit from the inherited GiftTokenes list. It creates and stores
 * the instance only when no object of that exact type is already present.
 */
namespace UFIDA.Retail.Discount
{
	/// <summary>
	/// Description of GiftMNLowerLimitCreate.
	/// </summary>
	public class GiftMNLowerLimitCreate:IGiftTokenCreate
	{
		public GiftMNLowerLimitCreate()
		{
		}
		
		#region IGiftTokenCreate 成员
		public override IGiftToken CreateGiftToken()
		{
			foreach ( IGiftToken obj in GiftTokenes )
			{
				if ( obj.GetType() == typeof( GiftMNLowerLimit ) ) return obj;
			}
			IGiftToken temp = new GiftMNLowerLimit();
			GiftTokenes.Add( temp );
			return temp;
		}
		#endregion
	}
}
