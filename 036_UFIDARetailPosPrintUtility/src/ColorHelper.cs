/*
 * Converts a Color to and from the text "A,R,G,B", so ConvertFromString reads back what
 * ConvertToString writes.
 */
using System;
using System.Drawing;

namespace UFIDA.Retail.PosPrint.Utility
{
    public class ColorHelper
    {
        public static string ConvertToString(Color color)
        {
            return String.Format("{0},{1},{2},{3}", color.A, color.R, color.G, color.B);
        }

        public static Color ConvertFromString(string colorText)            
        {
            // Parts after the fourth are ignored, and each value must be from 0 to 255 for
            // Color.FromArgb.
            string[] colors = colorText.Split(',');
            int a = Convert.ToInt32(colors[0]);
            int r = Convert.ToInt32(colors[1]);
            int g = Convert.ToInt32(colors[2]);
            int b = Convert.ToInt32(colors[3]);

            Color color = Color.FromArgb(a, r, g, b);
            return color;
        }
    }
}
