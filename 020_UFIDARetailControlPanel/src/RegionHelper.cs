/*
 * Clips a control to a rounded-rectangle region made by GraphicsPathHelper.CreatePath; the short
 * overload uses radius 8 on all corners.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace UFIDA.Retail.ControlPanel {
    public static class RegionHelper {

        public static void CreateRegion(Control control, Rectangle bounds, int radius, RoundStyle roundStyle) {
            using (GraphicsPath path = GraphicsPathHelper.CreatePath(bounds, radius, roundStyle, true) ) {
                Region region = new Region(path);
                //解决锯齿
                path.Widen(Pens.White);
                region.Union(path);
                // The previous region is disposed before the new one is assigned to the control.
                if (control.Region != null) {
                    control.Region.Dispose();
                }
                control.Region = region;
            }

          
        }

        public static void CreateRegion(Control control, Rectangle bounds) {
            RegionHelper.CreateRegion(control, bounds, 8 , RoundStyle.All);
        }
    }
}
