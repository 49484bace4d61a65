/*
 * Supplies shared UI colors through one lazily created instance reached via Instance; the private
 * constructor keeps other code from making more. Each color property builds and returns the same
 * RGB value (220, 240, 255) on every read.
 */
using System.Drawing;

namespace UFIDA.Retail.Components
{
    public class Style
    {
        private static Style instance;
        public static Style Instance
        {
            get
            {
                if (instance == null)
                {
                    instance = new Style();
                }
                return instance;
            }
        }
        private Style() { }
        /// <summary>
        /// Each area has its own property, so changing one value affects only that area.
        /// </summary>
        public Color MainFormColor
        {
            get { return Color.FromArgb(220, 240, 255); }
        }
        public Color ToolBarColor
        {
            get { return Color.FromArgb(220, 240, 255); }
        }
        public Color MainControlColor
        {
            get { return Color.FromArgb(220, 240, 255); }
        }
        public Color ExButtonColor
        {
            get { return Color.FromArgb(220, 240, 255); }
        }
        public Color ExPageGridColor
        {
            get { return Color.FromArgb(220, 240, 255); }
        }
    }
}
