/*
 * Builds a closed GraphicsPath for a rectangle whose corners are rounded as a RoundStyle picks,
 * for drawing an outline or setting a control's region. Each rounded corner is a quarter arc.
 * Straight edges come from GraphicsPath joining each new segment to the end of the last one.
 * CloseFigure adds the final edge back to the start.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace UFIDA.Retail.ControlPanel
{
    /// <summary>
    /// 创建GraphicsPath的帮助类
    /// </summary>
    public static class GraphicsPathHelper
    {
        #region Methods
        /// <summary>
        /// 创建一个圆角矩形GraphicsPath
        /// </summary>
        /// <param name="rect">矩形区域</param>
        /// <param name="radius">圆角半径</param>
        /// <param name="style">圆角样式</param>
        /// <param name="correction">是否进行修正，GraphicsPath在不进行Pen绘制时，其尺寸要比实际尺寸大一个像素（右下角），
        /// 进行Pen绘制时就恰好等于实际尺寸，所以当要为控件设置Region并且不进行Pen绘制时，需要进行如下尺寸修正：
        /// 宽度 -1，高度 -1</param>
        /// <returns></returns>
        public static GraphicsPath CreatePath(Rectangle rect, int radius, RoundStyle style, bool correction)
        {
            GraphicsPath path = new GraphicsPath();
            // With correction, the right and bottom edges move in by one pixel. For example, with
            // a rect at X 0, width 100 and radius 10, the top-right arc box starts at 100 - 10 - 1
            // = 89.
            int offset = correction ? 1 : 0;

            // radius is the width and height of each arc's bounding box, so the curve's real
            // radius is half of it. Any style not listed here leaves the path empty.
            switch (style)
            {
                case RoundStyle.None:
                    // A plain rectangle does not use the offset, so correction does not shrink it.
                    path.AddRectangle(rect);
                    break;
                case RoundStyle.All:
                    path.AddArc(rect.X, rect.Y, radius, radius, 180, 90);
                    path.AddArc(rect.Right - radius - offset, rect.Y, radius, radius, 270, 90);
                    path.AddArc(rect.Right - radius - offset, rect.Bottom - radius - offset, radius, radius, 0, 90);
                    path.AddArc(rect.X, rect.Bottom - radius - offset, radius, radius, 90, 90);
                    break;
                case RoundStyle.Left:
                    path.AddArc(rect.X, rect.Y, radius, radius, 180, 90);
                    // Only the right edge is added. The top and bottom edges come from the
                    // automatic joins between the arcs and this line.
                    path.AddLine(rect.Right - offset, rect.Y, rect.Right - offset, rect.Bottom - offset);
                    path.AddArc(rect.X, rect.Bottom - radius - offset, radius, radius, 90, 90);
                    break;
                case RoundStyle.Right:
                    path.AddArc(rect.Right - radius - offset, rect.Y, radius, radius, 270, 90);
                    path.AddArc(rect.Right - radius - offset, rect.Bottom - radius - offset, radius, radius, 0, 90);
                    // This left edge ends at the top-left corner, and closing the figure joins it
                    // back to the first arc.
                    path.AddLine(rect.X, rect.Bottom - offset, rect.X, rect.Y);
                    break;
                case RoundStyle.Top:
                    path.AddArc(rect.X, rect.Y, radius, radius, 180, 90);
                    path.AddArc(rect.Right - radius - offset, rect.Y, radius, radius, 270, 90);
                    path.AddLine(rect.Right - offset, rect.Bottom - offset, rect.X, rect.Bottom - offset);
                    break;
                case RoundStyle.Bottom:
                    path.AddArc(rect.Right - radius - offset, rect.Bottom - radius - offset, radius, radius, 0, 90);
                    path.AddArc(rect.X, rect.Bottom - radius - offset, radius, radius, 90, 90);
                    path.AddLine(rect.X, rect.Y, rect.Right - offset, rect.Y);
                    break;
                case RoundStyle.BottomLeft:
                    path.AddArc(rect.X, rect.Bottom - radius - offset, radius, radius, 90, 90);
                    // Square corners come from the line ends: this runs along the top edge, then
                    // down the right side to meet the closing edge.
                    path.AddLine(rect.X, rect.Y, rect.Right - offset, rect.Y);
                    path.AddLine(rect.Right - offset, rect.Y, rect.Right - offset, rect.Bottom - offset);
                    break;
                case RoundStyle.BottomRight:
                    path.AddArc(rect.Right - radius - offset, rect.Bottom - radius - offset, radius, radius, 0, 90);
                    path.AddLine(rect.X, rect.Bottom - offset, rect.X, rect.Y);
                    path.AddLine(rect.X, rect.Y, rect.Right - offset, rect.Y);
                    break;
            }

            path.CloseFigure();

            // The path is created here and returned, so the caller owns it and should dispose it.
            return path;
        }
        #endregion

    }
}
