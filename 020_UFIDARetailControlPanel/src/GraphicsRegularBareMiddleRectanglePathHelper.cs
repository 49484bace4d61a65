/*
 * Builds one GraphicsPath of straight lines that traces an outer rectangle and then an inner one.
 * Each rectangle becomes four joined lines that run along the top, down the right, back along the
 * bottom and up the left. No new figure is started between the two rectangles, so the path also
 * links the outer top-left corner to the inner one. Under the default alternate fill mode, this
 * leaves the inner area unfilled.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace UFIDA.Retail.ControlPanel {
   public static class GraphicsRegularBareMiddleRectanglePathHelper {

        public static GraphicsPath CreatePath(Rectangle outBound, Rectangle inBound) {
            GraphicsPath path = new GraphicsPath();

            InsertBezierLineToGraphicsPath(path, outBound);
            InsertBezierLineToGraphicsPath(path, inBound);

            // Closes the figure from its last point, the inner top-left corner, back to the outer
            // top-left corner where it began.
            path.CloseFigure();
            return path;
        }

       public static void InsertBezierLineToGraphicsPath(GraphicsPath path, Rectangle bound) {
           InsertBezierLineToGraphicsPath(path, bound.X, bound.Y, bound.X + bound.Width, bound.Y); //上边直线

           //右边直线
           InsertBezierLineToGraphicsPath(path, bound.X + bound.Width, bound.Y, bound.X + bound.Width, bound.Y + bound.Height);

           //下边直线
           InsertBezierLineToGraphicsPath(path, bound.X + bound.Width, bound.Y + bound.Height, bound.X, bound.Y + bound.Height);

           //左边直线
           InsertBezierLineToGraphicsPath(path, bound.X, bound.Y + bound.Height, bound.X, bound.Y);
       }

        /// <summary>
        /// Adds one straight segment; AddLine joins it to the previous point of the current figure.
        /// </summary>
        private static void InsertBezierLineToGraphicsPath(GraphicsPath path, int startX, int startY, int endX, int endY) {
            path.AddLine(startX, startY, endX, endY);
        }


    }
}
