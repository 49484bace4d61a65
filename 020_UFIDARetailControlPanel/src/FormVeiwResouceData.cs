/*
 * Gathers the bitmaps the control panel draws from the project resources: normal, hover and
 * pressed images for the scroll bar's up arrow, down arrow and thumb, three images per language
 * for the list item, drop-down box and logo, and a checked and an unchecked checkbox. Each field
 * is read once, when its class is first used, and every caller then shares that same Bitmap
 * object.
 */
using System.Drawing;

namespace UFIDA.Retail.ControlPanel
{
    internal class VScrollBarIamge
    {
        public VScrollBarIamge() { }

        //上箭头默认，悬浮，按下状态
        public static class UpButton
        {
            public static readonly Bitmap Normal = Properties.Resources.top;  
            public static readonly Bitmap Hover = Properties.Resources.top_hover;
            public static readonly Bitmap Click = Properties.Resources.top_click;
        }

        //下箭头默认，悬浮，按下状态
        public static class DownButton
        {
            public static readonly Bitmap Normal = Properties.Resources.bottom;
            public static readonly Bitmap Hover = Properties.Resources.bottom_hover;
            public static readonly Bitmap Click = Properties.Resources.bottom_click;
        }

        //滚动条默认，悬浮，按下状态
        public static class BarButton
        {
            /// <summary>
            /// All three thumb states use the same image, so the bar looks the same when hovered or
            /// pressed.
            /// </summary>
            public static readonly Bitmap Normal = Properties.Resources.bar;
            public static readonly Bitmap Hover = Properties.Resources.bar;
            public static readonly Bitmap Click = Properties.Resources.bar;
        }
    }
    internal class LanguageItemData
    {
        public LanguageItemData() {}
        /// <summary>
        /// These shared readonly fields serve every caller, so disposing one leaves all other users
        /// holding a disposed bitmap.
        /// </summary>
        public static readonly Bitmap English_Item = Properties.Resources.language_en; //英文正常
        public static readonly Bitmap SimplifiedChinese_Item = Properties.Resources.language_cn;//简体正常
        public static readonly Bitmap TraditionalChinese_Item = Properties.Resources.language_tw;//繁体正常
        public static readonly Bitmap English= Properties.Resources.input_en;//英文下拉框
        public static readonly Bitmap SimplifiedChinese = Properties.Resources.input_cn;//简体下拉框
        public static readonly Bitmap TraditionalChinese = Properties.Resources.input_tw;//繁体下拉框
        public static readonly Bitmap English_Logo = Properties.Resources.en;//英文正常
        public static readonly Bitmap SimplifiedChinese_Logo = Properties.Resources.cn;//简体正常
        public static readonly Bitmap TraditionalChinese_Logo = Properties.Resources.tw;//繁体正常
    }

    internal class CheckBoxImage
    {
        public CheckBoxImage() { }
        public static readonly Bitmap CheckBox_Hight = Properties.Resources.checkbox_select;//复选框选中状态
        public static readonly Bitmap CheckBox = Properties.Resources.checkbox;//复选框未选中
    }
}
