/*
 * The enum values match the stored mode codes, so members must keep their numbers. None (0) also
 * serves as the fallback that GetPromotionUnitMode returns for unknown codes.
 */
namespace UFIDA.Retail.Promotion
{
    /// <summary>
    /// 促销方式的享受模式（PromotionPloyDetail.ftinPromotionUnitMode）
    /// </summary>
    public enum PromotionUnitMode
    {
        None = 0,
        /// <summary>促销价</summary>
        PromotionPrice = 1,
        /// <summary>打折</summary>
        DisRatio = 2,
        /// <summary>降价</summary>
        DisMoney = 3,
        /// <summary>赠送</summary>
        GiveItems = 4,
        /// <summary>送礼券</summary>
        GiftToken = 5
    }
}
