// Stand-in for Crownwood DotNetMagic (Crownwood.DotNetMagic.Common): the visual styles and the
// colours each one draws with. Written for the program's callers; not the vendor's code.
using System.Drawing;

namespace Crownwood.DotNetMagic.Common
{
    /// <summary>Look of the tab, docking and tree controls. The program casts 2 and 3 to it.</summary>
    public enum VisualStyle
    {
        IDE = 0,
        Plain = 1,
        Office2003 = 2,
        IDE2005 = 3,
        Office2007Blue = 4
    }

    /// <summary>Colours each style paints headers, captions and tabs with.</summary>
    internal static class StylePalette
    {
        public static Color HeaderBack(VisualStyle style)
        {
            switch (style)
            {
                case VisualStyle.Office2003: return Color.FromArgb(196, 218, 250);
                case VisualStyle.IDE2005: return Color.FromArgb(228, 236, 247);
                case VisualStyle.Office2007Blue: return Color.FromArgb(191, 219, 255);
                default: return SystemColors.Control;
            }
        }

        public static Color TabSelected(VisualStyle style)
        {
            return style == VisualStyle.Plain ? SystemColors.Window : Color.FromArgb(71, 129, 203);
        }

        public static Color TabSelectedText(VisualStyle style)
        {
            return style == VisualStyle.Plain ? SystemColors.ControlText : Color.White;
        }

        public static Color TabInactive(VisualStyle style)
        {
            return ColorMath.Light(HeaderBack(style));
        }

        public static Color Border(VisualStyle style)
        {
            return style == VisualStyle.Plain ? SystemColors.ControlDark : Color.FromArgb(101, 147, 207);
        }
    }

    internal static class ColorMath
    {
        public static Color Light(Color c)
        {
            return Color.FromArgb(c.A, (c.R + 255) / 2, (c.G + 255) / 2, (c.B + 255) / 2);
        }
    }
}
