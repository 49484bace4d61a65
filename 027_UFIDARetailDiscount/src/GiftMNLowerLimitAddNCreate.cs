/*
 * Caches one gift-token handler per factory. CreateGiftToken returns the GiftMNLowerLimitAddN
 * already in the inherited GiftTokenes list, or builds, registers and returns a new one.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// GiftMNLowerLimitAddNCreate 的摘要说明。
    /// </summary>
    public class GiftMNLowerLimitAddNCreate : IGiftTokenCreate
    {
        public GiftMNLowerLimitAddNCreate()
        {
        }

        public override IGiftToken CreateGiftToken()
        {
            foreach (IGiftToken iGiftMLower in this.GiftTokenes)
            {
                // Exact GetType comparison, so derived types never satisfy the lookup.
                if (iGiftMLower.GetType() == typeof(GiftMNLowerLimitAddN))
                {
                    return iGiftMLower;
                }
            }
            IGiftToken iNewGiftMLower = new GiftMNLowerLimitAddN();
            this.GiftTokenes.Add(iNewGiftMLower);
            return iNewGiftMLower;
        }

    }
}
