/*
 * Gives one kind of button its own fixed look on top of ButtonStyle. The constructor assigns the
 * button size, a start and an end colour, and the font size. The four property overrides pass
 * every get and set straight to the base class.
 */
using System.Drawing;

namespace UFIDA.Retail.RetailReceipt.Styles
{
    public class ButtonItemTypeStyle : ButtonStyle
    {
        public ButtonItemTypeStyle()
        {
            Rectangle curscreenRec = this.CurScreenRec;
            int width = curscreenRec.Width;
            int height = this.CurScreenRec.Height;

            // These assignments go through the overrides below, but each override only forwards,
            // so the values still land in ButtonStyle's storage.
            ButtonWidth = 91;
            ButtonHeight = 47;
            DefaultStartColor = Color.FromArgb(214, 230, 251);
            DefaultEndColor = Color.FromArgb(154, 187, 234);
            FontEmSize = 8f;
        }

        /// <summary>
        /// The ButtonHeight, ButtonWidth, DefaultStartColor and DefaultEndColor overrides add no
        /// behaviour of their own, so reads return exactly what ButtonStyle holds.
        /// </summary>
        public override int ButtonHeight
        {
            get
            {
                return base.ButtonHeight;
            }
            set
            {
                base.ButtonHeight = value;
            }
        }
        public override int ButtonWidth
        {
            get
            {
                return base.ButtonWidth;
            }
            set
            {
                base.ButtonWidth = value;
            }
        }

        public override Color DefaultStartColor
        {
            get
            {
                return base.DefaultStartColor;
            }
            set
            {
                base.DefaultStartColor = value;
            }
        }

        public override Color DefaultEndColor
        {
            get
            {
                return base.DefaultEndColor;
            }
            set
            {
                base.DefaultEndColor = value;
            }
        }
    }
}
