/*
 * Settings for a text display area: what to show, which direction and the scroll interval. What
 * TextList returns depends on PlayerType. In store-name and promotion modes it reads system
 * parameters on every get. Only Advertisement returns the stored array, so a value set in another
 * mode is kept but not returned. PlayerType is hidden from the property grid.
 */
using System;
using System.ComponentModel;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.DualView
{
    /// <summary>
    /// 文字播放的内容
    /// </summary>
    public enum TextPlayerType
    {
        /// <summary>门店名称</summary>
        StoreName,
        /// <summary>当前有效、在双屏上显示的促销活动标题</summary>
        PromotionInfo,
        /// <summary>自定义的广告文字</summary>
        Advertisement
    }

    /// <summary>
    /// 文字的方向
    /// </summary>
    public enum TextPlayDirection
    {
        horizon,
        vertical
    }

    /// <summary>
    /// 文字播放区域的配置
    /// </summary>
    [Serializable]
    public class UCTextConfig : UCBaseConfig
    {
        /// <summary>
        /// Starts as an empty array rather than null, so a new Advertisement config yields an empty
        /// list.
        /// </summary>
        private string[] textList = new string[0];
        private TextPlayerType playerType = TextPlayerType.StoreName;
        private TextPlayDirection textDirection = TextPlayDirection.horizon;
        private int interval = 5;

        [Browsable(false)]
        public TextPlayerType PlayerType { get { return playerType; } set { playerType = value; } }

        public TextPlayDirection TextDirection { get { return textDirection; } set { textDirection = value; } }

        /// <summary>
        /// 滚动间隔（计时器间隔为其 4 倍毫秒）
        /// </summary>
        public int Interval { get { return interval; } set { interval = value; } }

        /// <summary>
        /// 播放的文字：门店名称与促销标题取自系统设置（SysPara 的 StoreName、PromotionInfo），广告为自定义文字。
        /// </summary>
        public string[] TextList
        {
            get
            {
                switch (playerType)
                {
                    case TextPlayerType.StoreName:
                        // Wrapped in a one-element array so callers handle every mode as a list.
                        return new string[] { SysPara.GetString("StoreName") };
                    case TextPlayerType.PromotionInfo:
                        // Contains is checked first so a missing parameter yields an empty array
                        // instead of a failed lookup. A present value is cast to string[].
                        return SysPara.Contains("PromotionInfo") ? (string[])SysPara.GetSysPara("PromotionInfo") : new string[0];
                    default:
                        return textList;
                }
            }
            set { textList = value; }
        }
    }
}
