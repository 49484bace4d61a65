/*
 * Keeps the form's size, which starts at 521 by 496, beside a fixed standard size and a background
 * image.
 */
using System.Drawing;

namespace UFIDA.Retail.ControlPanel
{
    //初始化的一些静态类型
    static class FormData
    {
        /// <summary>
        /// These are writable, unlike the Standard values, so they can drift from them.
        /// </summary>
        public static int Width = 521;
        public static int Height = 496;

        //容许组件继续根据控件的大小进行动态的设置
        public static readonly int StandardWidth = 521;
        public static readonly int StandardHeight = 496;

        //背景图片
        public static readonly Bitmap BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.loginBack;
    }
}
