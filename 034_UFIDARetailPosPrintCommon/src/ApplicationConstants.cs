/*
 * Holds process-wide defaults as public static fields: sizes, text settings, fonts and colours for
 * text, separator-line, image and row layout elements, plus configuration file names, a template
 * image directory and the image resolution. None of the fields is readonly, so any code can
 * replace a value, and the change is seen by every later reader in the process. The static
 * constructor runs once, after the field initializers and before the class is first used. It sets
 * ImageResulotion from the system parameter PrinterType, so the initializer value of 96 is never
 * what callers read.
 */
using System;
using System.Drawing;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.PosPrint.Common
{
    public class ApplicationConstants
    {
        public static String DefaultSectionLayoutElementTitle = "...";
        
        //文本元素
        public static int DefaultTextLayoutElementPadding = 2;
        public static int DefaultReportLayoutElementWidth = 300;
        public static int DefaultTextLayoutElementHeight = 20;
        public static int DefaultTextLayoutElementWidth = 72;
        public static string DefaultTextLayoutElementDataType = "string";
        public static string DefaultTextLayoutElementText = "";
        public static string DefaultTextLayoutElementValue = "";
        public static TextAlign DefaultTextLayoutElementTextAlign = TextAlign.Left;
        public static Color DefaultTextLayoutElementForeColor = Color.Black;
        /// <summary>
        /// Both Font instances are created once and shared by every reader, so disposing either one
        /// makes it unusable everywhere.
        /// </summary>
        public static Font DefaultFont = new Font("Fixedsys", 9);
        public static Font ImageDefaultFont = new Font("宋体", 9);
        
        //分隔符元素
        public static int DefaultLineLayoutElementHeight = 20;
        public static int DefaultLineLayoutElementLineWidth = 1;
        public static int DefaultLineLayoutElementLineSeparaterWidth = 2;
        public static int DefaultLineLayoutElementLineSplitWidth = 6;
        public static int DefaultLineLayoutElementWidth = 300;
        public static string DefaultLineLayoutElementText = "-";
        
        //图片元素
        public static int DefaultImageLayoutElementHeight = 60;
        public static int DefaultImageLayoutElementWidth = 100;

        public static int MinRowLayoutElementHeight = 20;

        public static String ConfigFileName = "PosPrint.config";
        public static String ConfigDBFileName = "PosPrintDBConfig.config";
        public static String ImageFileName = "PosPrintImage.config";
        /// <summary>
        /// The 96 here is always overwritten by the static constructor before any other code can
        /// read the field.
        /// </summary>
        public static float ImageResulotion =96;

        #region 客户端定义的常量

        public static Color DefaultLayoutElementBackColor = Color.White;

        //打印预览
        public static Color SectionBackColor = Color.White;

        public static Color SelectedSectionBorderColor = Color.DarkCyan;

        public static Color SectionBorderColor = Color.DarkGray;

        public static Color RowBorderColor = Color.Silver;

        public static Color SelectedRowBorderColor = Color.DarkCyan;

        public static Color RowBackColor = Color.White;

        public static Color TextDesignObjectBorderColor = Color.Silver;

        public static String PosPrintTemplateImageDirectory = @"..\Data\Xml\Template\Custom\Images";
        #endregion

        static ApplicationConstants()
        {
            // This is an exact string comparison: only the value "1" selects 128, and any other
            // value, including null or empty, selects 96.
            if (Retail.Common.Tools.GetStringSysPara("PrinterType") == "1")
            {
                ImageResulotion = 128;
            }
            else
            {
                ImageResulotion = 96;
            }
        }
    }
}
