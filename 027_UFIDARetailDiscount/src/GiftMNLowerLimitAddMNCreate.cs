/*
 * Factory keeping one GiftMNLowerLimitAddMN per inherited GiftTokenes collection: it returns the
 * first entry of exactly that type, and only when none exists does it create one, store it there
 * and return it.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 买m送n赠券工厂
    /// </summary>
    public class GiftMNLowerLimitAddMNCreate : IGiftTokenCreate
    {
        public GiftMNLowerLimitAddMNCreate() { }

        public override IGiftToken CreateGiftToken()
        {
            IGiftToken objIGiftToken = null;
            foreach (IGiftToken objT in GiftTokenes)
            {
                if (objT.GetType() == typeof(GiftMNLowerLimitAddMN))
                {
                    objIGiftToken = objT;
                    return objIGiftToken;
                }
            }
            objIGiftToken = new GiftMNLowerLimitAddMN();
            GiftTokenes.Add(objIGiftToken);
            return objIGiftToken;
        }
    }
}
