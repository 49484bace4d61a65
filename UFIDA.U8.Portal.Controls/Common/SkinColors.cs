using System.Drawing;
using System.Drawing.Drawing2D;

namespace UFIDA.U8.Portal.Common
{
    /// <summary>
    /// The colours of the skinned forms and strips: a dark blue caption and menu band, a light
    /// tool bar and a dark status band.
    /// </summary>
    public static class SkinColors
    {
        public static readonly Color CaptionTop = Color.FromArgb(44, 105, 178);
        public static readonly Color CaptionBottom = Color.FromArgb(23, 74, 140);
        public static readonly Color CaptionText = Color.White;
        public static readonly Color Border = Color.FromArgb(18, 60, 118);
        public static readonly Color ToolTop = Color.FromArgb(250, 252, 255);
        public static readonly Color ToolBottom = Color.FromArgb(216, 232, 248);
        public static readonly Color StatusTop = Color.FromArgb(36, 92, 162);
        public static readonly Color StatusBottom = Color.FromArgb(18, 60, 118);
        public static readonly Color ItemHot = Color.FromArgb(120, 255, 255, 255);
        public static readonly Color ItemPressed = Color.FromArgb(160, 255, 255, 255);

        /// <summary>Fills the rectangle with a top-to-bottom gradient.</summary>
        public static void FillBand(Graphics g, Rectangle rect, Color top, Color bottom)
        {
            if (rect.Width <= 0 || rect.Height <= 0)
            {
                return;
            }
            using (LinearGradientBrush brush = new LinearGradientBrush(rect, top, bottom, LinearGradientMode.Vertical))
            {
                g.FillRectangle(brush, rect);
            }
        }
    }
}
