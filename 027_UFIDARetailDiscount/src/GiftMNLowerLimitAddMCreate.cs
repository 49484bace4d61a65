/*
 * Factory keeping a single GiftMNLowerLimitAddM per inherited GiftTokenes collection:
 * CreateGiftToken returns the first entry whose exact type matches, otherwise creates one, adds it
 * to the collection and returns it, so later calls reuse it.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 买m送m赠券工厂
    /// </summary>
    public class GiftMNLowerLimitAddMCreate : IGiftTokenCreate
    {
        public GiftMNLowerLimitAddMCreate() { }

        public override IGiftToken CreateGiftToken()
        {
            IGiftToken objIGiftToken = null;
            foreach (IGiftToken objT in GiftTokenes)
            {
                if (objT.GetType() == typeof(GiftMNLowerLimitAddM))
                {
                    objIGiftToken = objT;
                    return objIGiftToken;
                }
            }
            objIGiftToken = new GiftMNLowerLimitAddM();
            GiftTokenes.Add(objIGiftToken);
            return objIGiftToken;
        }
    }
}
