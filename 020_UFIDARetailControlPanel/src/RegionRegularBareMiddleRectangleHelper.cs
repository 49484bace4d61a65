/*
 * Cuts a Windows Forms control to a frame-shaped region built from an outer and an inner
 * rectangle. The path's filled area becomes a Region, its widened outline is united in, and the
 * result replaces the control's old Region. One overload takes the whole path from a helper; the
 * other adds only the outer figure and draws the inner one with rounded top or bottom corners.
 */
using System.Drawing.Drawing2D;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.ControlPanel
{
    public static class RegionRegularBareMiddleRectangleHelper
    {

        public static void CreateRegionAndCutControl(Control control, Rectangle outBound, Rectangle inBound)
        {
            using (GraphicsPath path = GraphicsRegularBareMiddleRectanglePathHelper.CreatePath(outBound,
                inBound))
            {
                Region region = new Region(path);

                // Widening with the one-pixel Pens.White and uniting keeps the outline's own
                // pixels inside the region, so the frame edge is not clipped.
                path.Widen(Pens.White);

                region.Union(path);
                if (control.Region != null)
                {
                    // Releases the old region's GDI+ handle before the new region takes its place.
                    control.Region.Dispose();
                }
                control.Region = region;
            }
        }

        public static void CreateRegionAndCutControl(Control control, Rectangle outBound, Rectangle inBound, int radius, RoundStyle style)
        {
            GraphicsPath path = new GraphicsPath();

            GraphicsRegularBareMiddleRectanglePathHelper.InsertBezierLineToGraphicsPath(path,
                outBound);

            Region region;

            switch (style)
            {
                case RoundStyle.Top:
                    // Traces up the left side, across the rounded top, down the right side and
                    // back along the bottom; e.g. inBound (10,10,100,50) with radius 8 runs from
                    // (10,60) to (10,18), along the top from x 18 to 102, then down to (110,60).
                    path.AddLine(inBound.X, inBound.Y + inBound.Height, inBound.X, inBound.Y + radius);
                    path.AddArc(inBound.X + 1, inBound.Y + 1, radius, radius, 180, 90);
                    path.AddLine(inBound.X + radius, inBound.Y, inBound.X + inBound.Width - radius, inBound.Y);
                    path.AddArc(inBound.X + inBound.Width - radius, inBound.Y, radius, radius, 90, 90);
                    path.AddLine(inBound.X + inBound.Width, inBound.Y + radius, inBound.X + inBound.Width,
                        inBound.Y + inBound.Height);
                    path.AddLine(inBound.X + inBound.Width, inBound.Y + inBound.Height, inBound.X,
                        inBound.Y + inBound.Height);
                    break;
                case RoundStyle.Bottom:
                    path.AddLine(inBound.X, inBound.Y,
                        inBound.X + inBound.Width, inBound.Y);
                    path.AddLine(inBound.X + inBound.Width, inBound.Y,
                        inBound.X + inBound.Width, inBound.Y + inBound.Height - radius);
                    path.AddArc(inBound.X + inBound.Width - radius - 1, inBound.Y + inBound.Height - radius,
                        radius, radius, 0, 90);
                    path.AddLine(inBound.X + inBound.Width - radius, inBound.Y + inBound.Height - radius,
                        inBound.X + radius, inBound.Y + inBound.Height);
                    path.AddArc(inBound.X, inBound.Y + inBound.Height - radius,
        radius, radius, 270, 90);
                    path.AddLine(inBound.X, inBound.Y + inBound.Height - radius,
                    inBound.X, inBound.Y);
                    break;
                // Any other style adds no inner figure, so only the outer figure shapes the
                // region.
                default:
                    break;
            }
            // With the path's default alternate fill mode, an inner figure inside the outer one is
            // left out of the region, leaving the middle open.
            path.CloseFigure();
            region = new Region(path);
            path.Widen(Pens.White);
            region.Union(path);
            if (control.Region != null)
            {
                control.Region.Dispose();
            }
            control.Region = region;
        }
    }

}
