/*
 * Holds two shared colours, a border colour and a white background, as mutable static fields.
 */
using System.Drawing;

namespace UFIDA.Retail.ControlPanel
{
    class ComboBoxRowsData
    {
        /// <summary>
        /// 边框颜色
        /// </summary>
        public static Color RimColor = Color.FromArgb(255, 88, 145, 187);

        /// <summary>
        /// 背景颜色
        /// </summary>
        public static Color BackgroundColor = Color.White;
    }
}
