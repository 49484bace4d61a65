/*
 * Holds the look of a button: its size, gradient colours, font description and margin, plus
 * figures taken from the primary screen. The constructor classes the screen's working-area width
 * into a PixelType and sets a light-blue gradient. Callers can then change any setting. ButtonFont
 * builds a Font from FontName, FontEmSize and FontStyle each time it is read. WidthScale and
 * HeightScale compare the current working area with a 1280x1024 reference.
 */
using System;
using System.Drawing;
using Enum = System.Enum;

namespace UFIDA.Retail.RetailReceipt.Styles
{
    public class ButtonStyle
    {
        #region Define field

        private Size buttonSize;
        private Color defaultStartColor;
        private Color defaultEndColor;
        private Size fontSize;
        private string fontName = "Microsoft Sans Serif";
        private string fontStyle = "Regular";
        private float fontEmSize = 8f;
        private int iMargin =1;
        /// <summary>
        /// Public field filled once by the constructor; later screen changes do not update it,
        /// unlike CurScreenRec.
        /// </summary>
        public PixelType curPixelType;

        #endregion
        #region Constructor function

        public ButtonStyle()
        {
            // WorkingArea leaves out docked bars such as the taskbar, so it can be smaller than
            // the resolution. A width of 1024 gives Pixel1024X768, 800 or less gives Pixel800X600,
            // and anything wider gives PixelHigher.
            Rectangle curResolution = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea;
            if (curResolution.Width <= 800)
            {
                curPixelType = PixelType.Pixel800X600;
            }
            else if (curResolution.Width > 800 && curResolution.Width <= 1024)
            {
                curPixelType = PixelType.Pixel1024X768;
            }
            else
            {
                curPixelType = PixelType.PixelHigher;
            }
            this.defaultStartColor = Color.FromArgb(214, 230, 251);
            this.defaultEndColor = Color.FromArgb(154, 187, 234);

        }
        #endregion

        #region Property of class

        public Rectangle CurScreenRec
        {
            get { return System.Windows.Forms.Screen.PrimaryScreen.WorkingArea; }
        }

        public virtual int ButtonWidth
        {
            get { return this.buttonSize.Width; }
            // buttonSize is a struct field, so this changes its Width in place, and ButtonSize
            // shows the new width.
            set { buttonSize.Width = value; }
        }

        public virtual int ButtonHeight
        {
            get { return this.buttonSize.Height; }
            set { buttonSize.Height = value; }
        }

        public virtual System.Drawing.Size ButtonSize
        {
            get { return buttonSize; }
            set { this.buttonSize = value; }
        }

        /// <summary>
        /// Each read returns a new Font object, which the caller should dispose when finished with
        /// it.
        /// </summary>
        public virtual System.Drawing.Font ButtonFont
        {
            get
            {
                // fontStyle must name a FontStyle member such as "Regular" or "Bold", or a comma
                // list like "Bold, Italic". Enum.Parse throws an ArgumentException for any other
                // text.
                object fontStyleValue = Enum.Parse(typeof(System.Drawing.FontStyle), fontStyle);

                if (fontStyleValue != null)
                    return new System.Drawing.Font(fontName, fontEmSize, (System.Drawing.FontStyle)fontStyleValue);
                else
                    return new System.Drawing.Font(fontName, fontEmSize);
            }
        }

        public virtual System.Drawing.Color DefaultStartColor
        {
            get { return defaultStartColor; }
            set { this.defaultStartColor = value; }
        }

        public virtual System.Drawing.Color DefaultEndColor
        {
            get { return defaultEndColor; }
            set { this.defaultEndColor = value; }
        }

        public float FontEmSize
        {
            get { return fontEmSize; }
            set { fontEmSize = value; }
        }

        public double WidthScale
        {
            // Reads the screen on every call. For example, a working area 1024 pixels wide gives
            // 1024 / 1280.0 = 0.8.
            get { return this.CurScreenRec.Width / 1280.0; }
        }

        public double HeightScale
        {
            get { return this.CurScreenRec.Height / 1024.0; }
        }

        public int Margin
        {
            get { return iMargin; }
            set { iMargin = value; }
        }

        public string FontName
        {
            get { return fontName; }
            set { fontName = value; }
        }

        public string FontStyle
        {
            get { return fontStyle; }
            set { fontStyle = value; }
        }
        #endregion
    }
}
