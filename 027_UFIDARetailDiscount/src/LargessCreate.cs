/*
 * Hands out one shared Largess from the inherited preferentialQuomods list. It creates and adds
 * one only when no instance of that exact type is already stored.
 */
namespace UFIDA.Retail.Discount
{
	/// <summary>
	/// Description of Largess.
	/// </summary>
	public class LargessCreate : IPreferentialQuomodoCreate
	{
		public LargessCreate()
		{
		}
		
		#region IPreferentialQuomodoCreate 成员
		public override IPreferentialQuomodo CreatePreferentialQuomodo()
		{
			foreach ( IPreferentialQuomodo obj in preferentialQuomods )
			{
				if ( obj.GetType() == typeof( Largess ) ) return obj;
			}
			IPreferentialQuomodo temp = new Largess();
			preferentialQuomods.Add( temp );
			return temp;
		}
		#endregion
	}
}
