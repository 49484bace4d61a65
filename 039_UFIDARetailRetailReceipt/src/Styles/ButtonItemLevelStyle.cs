/*
 * Preset button style for item-level buttons. The constructor lets the ButtonStyle constructor
 * pick the screen class and its blue gradient first, then replaces those defaults with a 91x47
 * size, a white-to-dim-gray gradient and an 8-point font size. The overridden properties read and
 * write the base storage unchanged.
 */
using System.Drawing;

namespace UFIDA.Retail.RetailReceipt.Styles
{
   public class ButtonItemLevelStyle: ButtonStyle
    {
       #region Constructor function
       /// <summary>
       /// Calling base() first matters: the base constructor sets its own gradient colours, and
       /// these assignments must come after it to take effect.
       /// </summary>
       public ButtonItemLevelStyle():base()
       {
           this.ButtonWidth = 91;
           this.ButtonHeight = 47;

           this.DefaultStartColor = Color.White;
           this.DefaultEndColor = Color.DimGray;
           this.FontEmSize = 8f;
       }
       #endregion

       #region Property of class

        /// <summary>
        /// These overrides only forward to the base members, so a size set here is the same value
        /// ButtonStyle.ButtonSize returns.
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
        #endregion
    }
}
