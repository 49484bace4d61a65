/*
 * Groups the bitmaps used to draw input rows into three nested static classes: row backgrounds,
 * row icons and drop-down buttons. Each field reads its image from the generated resource class
 * once, when its nested class is initialized. After that, every caller gets the same Bitmap
 * instance, so no caller should dispose one.
 */
using System.Drawing;
using UFIDA.Retail.ControlPanel.Properties;

namespace UFIDA.Retail.ControlPanel {
    internal static class EveryRowImage {
        /// <summary>
        /// Top, middle and bottom background pieces, each with a highlighted variant named with
        /// Hight; the middle highlight is read from the input_select resource.
        /// </summary>
        public static class RowBackground {
            public static readonly Bitmap Intput_Top = UFIDA.Retail.ControlPanel.Properties.Resources.input_top;
            public static readonly Bitmap Intput_Top_Hight = UFIDA.Retail.ControlPanel.Properties.Resources.input_top_hi;
            public static readonly Bitmap Intput_Mid = UFIDA.Retail.ControlPanel.Properties.Resources.input_mid;
            public static readonly Bitmap Intput_Mid_Hight = UFIDA.Retail.ControlPanel.Properties.Resources.input_select;
            public static readonly Bitmap Intput_Bottom = UFIDA.Retail.ControlPanel.Properties.Resources.input_bottom;
            public static readonly Bitmap Intput_Bottom_Hight = UFIDA.Retail.ControlPanel.Properties.Resources.input_bottom_hi;
        }

        /// <summary>
        /// Icons shown at the left of a row; most come in a normal and a highlighted pair.
        /// </summary>
        public static class RowLogo {
            public static readonly Bitmap Squad = UFIDA.Retail.ControlPanel.Properties.Resources.IconTime;
            public static readonly Bitmap Squad_Hight = UFIDA.Retail.ControlPanel.Properties.Resources.IconTime_h;
            public static readonly Bitmap Operator = UFIDA.Retail.ControlPanel.Properties.Resources.iconUser;
            public static readonly Bitmap Operator_Hight = UFIDA.Retail.ControlPanel.Properties.Resources.IconUser_h;
            public static readonly Bitmap Password = UFIDA.Retail.ControlPanel.Properties.Resources.IconKey;
            public static readonly Bitmap Password_Hight = UFIDA.Retail.ControlPanel.Properties.Resources.IconKey_h;
            /// <summary>
            /// Account and Date have no image and stay null, so code that draws them has to allow
            /// for a null bitmap.
            /// </summary>
            public static readonly Bitmap Account = null;
            public static readonly Bitmap Date = null;
            public static readonly Bitmap Language = UFIDA.Retail.ControlPanel.Properties.Resources.cn;
        }

        /// <summary>
        /// Two arrow images, read from the dropdown and dropup resources.
        /// </summary>
        public static class RowButton {
            public static readonly Bitmap DropDown = UFIDA.Retail.ControlPanel.Properties.Resources.dropdown;
            public static readonly Bitmap DropUp = UFIDA.Retail.ControlPanel.Properties.Resources.dropup;
        }
    }
}
