/*
 * Maps a stored mode code to PromotionUnitMode and falls back to None for any value the enum does
 * not define.
 */
using System;

namespace UFIDA.Retail.Promotion
{
    /// <summary>
    /// 促销策略管理
    /// </summary>
    public class PromotionPloyManager
    {
        /// <summary>
        /// 由享受模式代码取享受模式；未知的代码为 None
        /// </summary>
        public static PromotionUnitMode GetPromotionUnitMode(int mode)
        {
            // Example: 2 gives DisRatio. 9 is undefined and gives None. 0 is defined and also
            // gives None.
            if (Enum.IsDefined(typeof(PromotionUnitMode), mode))
            {
                return (PromotionUnitMode)mode;
            }
            return PromotionUnitMode.None;
        }
    }
}
