namespace UFIDA.Retail.Discount.Tests
{
    /// <summary>
    /// The member price rules a promotion names (PromotionPloy.fchrVipPriceRule), as the engine's resources spell them.
    /// </summary>
    internal static class UFIDA_Retail_Discount_Texts
    {
        public const string AfterVipPrice = "给折后价优惠";
    }
}
