/*
 * Login button style that scales ButtonStyle's size and font to the current screen, taking 88×48
 * pixels at 1280×1024 as the reference, and sets a light-to-darker blue gradient. The overriding
 * properties only pass through to the base.
 */
using System;
using System.Drawing;

namespace UFIDA.Retail.RetailReceipt.Styles
{
    public class ButtonLoginStyle : ButtonStyle
    {
        public ButtonLoginStyle()
        {
            int width, heigth;
            width = CurScreenRec.Width;
            heigth = CurScreenRec.Height;
            
            //根据屏幕的大小在调整按钮的大小，以1280*1024分辨率上为88*48为准进行等比例换算
            this.ButtonWidth = Convert.ToInt32(width / 1280.0 * 88);
            this.ButtonHeight = Convert.ToInt32(heigth / 1024.0 * 48);
            
            this.DefaultStartColor = System.Drawing.Color.FromArgb(214, 230, 251);
            this.DefaultEndColor = System.Drawing.Color.FromArgb(154, 187, 234);
            //根据分辨率调整字体大小（以1280宽为准）
            FontEmSize = (float)width / 1280 * FontEmSize;
        }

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

        public override System.Drawing.Color DefaultStartColor
        {
            get { return base.DefaultStartColor; }
            set { base.DefaultStartColor = value; }
        }

        public override System.Drawing.Color DefaultEndColor
        {
            get { return base.DefaultEndColor; }
            set { base.DefaultEndColor = value; }
        }
    }
}
