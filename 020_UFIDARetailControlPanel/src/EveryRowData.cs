/*
 * Holds the fixed layout numbers for the login rows: a left and top anchor, row heights, a row
 * width taken from the form width minus both side margins, the enlarged size used on mouse enter,
 * and the text and background colours. The points and sizes are computed once from the standard
 * values, when each nested class is first used, so assigning a new value to a public int later
 * does not move points or sizes already built.
 */
using System.Windows.Forms;
using System.Drawing;

namespace UFIDA.Retail.ControlPanel
{
    internal class EveryRowData
    {
        public EveryRowData() { }
        // 每个行的位置
        public static class EveryRowLocation
        {
            public static Point Squad = new Point(StandardRowLocation.XFromLeft, StandardRowLocation.YFromTop);
            /// <summary>
            /// Each row starts one pixel above where the previous row ends, so neighbouring rows
            /// overlap by one pixel; with a top of 178 and heights of 36, Squad sits at y 178,
            /// Operator at 213 and Password at 248.
            /// </summary>
            public static Point Operator = new Point(StandardRowLocation.XFromLeft, StandardRowLocation.YFromTop + StandardRowSize.TopRowHeight - 1);
            public static Point Password = new Point(StandardRowLocation.XFromLeft, StandardRowLocation.YFromTop + StandardRowSize.TopRowHeight-2 + StandardRowSize.MiddleRowHeight);
            public static Point Language = new Point(StandardRowLocation.XFromLeft, StandardRowLocation.YFromTop + StandardRowSize.TopRowHeight-3 + StandardRowSize.MiddleRowHeight*2);
            public static Point Account = new Point(StandardRowLocation.XFromLeft, StandardRowLocation.YFromTop + StandardRowSize.TopRowHeight-4 + StandardRowSize.MiddleRowHeight * 3);
            /// <summary>
            /// Date, the sixth row, lands at 178 + 36 - 5 + 36 * 4 = 353, with the overlap growing
            /// by one per row.
            /// </summary>
            public static Point Date = new Point(StandardRowLocation.XFromLeft, StandardRowLocation.YFromTop + StandardRowSize.TopRowHeight - 5+ StandardRowSize.MiddleRowHeight*4);
           
        }

        //每个行的尺寸
        public static class  EveryRowSize
        {
            public static Size TopRow = new Size(StandardRowSize.Width, StandardRowSize.TopRowHeight);
            public static Size MiddleRow = new Size(StandardRowSize.Width, StandardRowSize.MiddleRowHeight);
            public static Size BottomRow = new Size(StandardRowSize.Width, StandardRowSize.BottomRowHeight);
        }

        //标准行尺寸
        public static class StandardRowSize
        {
            public static int TopRowHeight = 36;
            public static int MiddleRowHeight = 36;
            public static int BottomRowHeight = 36;
            /// <summary>
            /// Width is the form width less 84 and 85, so a form 738 wide gives rows 569 wide.
            /// </summary>
            public static int Width = FormData.Width - StandardRowLocation.XFromLeft - StandardRowLocation.XFromRight;
        }
        //行定位
        public static class StandardRowLocation
        {
            public static int XFromLeft = 84;
            public static int XFromRight = 85;
            public static int YFromTop = 178;
        }
        //进入某一行鼠标时控制行大小
        public static class MouseEnterRowSize
        {
            /// <summary>
            /// The hovered row grows by 5 in height, to 41, and by 4 in width.
            /// </summary>
            public static int Height = StandardRowSize.MiddleRowHeight + 5;
            public static int Width = StandardRowSize.Width + 4;
        }

        //颜色
        public static class RowColor
        {
            public static Color TextWatermarkColor = Color.FromArgb(255,179,179,179);
            public static Color TextColor = Color.FromArgb(255, 77, 77, 77);
            public static Color BackGroundColor = Color.FromArgb(255, 250, 252, 254);
        }
    }
}
