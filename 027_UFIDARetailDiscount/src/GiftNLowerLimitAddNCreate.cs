/*
 * Returns the single GiftNLowerLimitAddN held in the inherited GiftTokenes list, creating and
 * adding it on the first call. Because the type comparison is exact, later calls get that same
 * instance back.
 */
namespace  UFIDA.Retail.Discount
{
    public class GiftNLowerLimitAddNCreate : IGiftTokenCreate
    {
        public GiftNLowerLimitAddNCreate()
        {}

        public override IGiftToken CreateGiftToken()
        {
            foreach (IGiftToken obj in this.GiftTokenes)
            {
                if (obj.GetType() == typeof(GiftNLowerLimitAddN))
                {
                    return obj;
                }
            }
            IGiftToken retGift = new GiftNLowerLimitAddN();
            this.GiftTokenes.Add(retGift);
            return retGift;
        }
    }
}
