/*
 * Serializable settings shared by display areas, plus the PlayerVisible choice of when an area
 * appears. Width and Height start at 0 and both colors at Color.Empty, while visibility starts as
 * Shown. Because configs are deep-copied by binary serialization, every field added here, Font
 * included, must stay serializable.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.DualView
{
    /// <summary>
    /// 播放区域何时显示
    /// </summary>
    public enum PlayerVisible
    {
        /// <summary>总是显示</summary>
        Shown,
        /// <summary>总是隐藏（设计模式下仍显示）</summary>
        Hidden,
        /// <summary>只在有零售数据时显示</summary>
        RetailShown,
        /// <summary>只在没有零售数据时显示</summary>
        RetailHidden
    }

    /// <summary>
    /// 双屏上一个播放区域的配置：大小、颜色、字体、何时显示。设计模式下由 FormItemSetup 编辑，
    /// 保存到 Data\XML\Config\Custom\&lt;控件名&gt;.cfg。
    /// </summary>
    [Serializable]
    public class UCBaseConfig
    {
        private int width;
        private int height;
        private Color backColor;
        private Color foreColor;
        /// <summary>
        /// Starting from the default control font keeps Font non-null for a newly created config.
        /// </summary>
        private Font font = Control.DefaultFont;
        private PlayerVisible playerVisible = PlayerVisible.Shown;

        public int Width { get { return width; } set { width = value; } }

        public int Height { get { return height; } set { height = value; } }

        public Color BackColor { get { return backColor; } set { backColor = value; } }

        public Color ForeColor { get { return foreColor; } set { foreColor = value; } }

        public Font Font { get { return font; } set { font = value; } }

        public PlayerVisible PlayerVisible { get { return playerVisible; } set { playerVisible = value; } }
    }
}
