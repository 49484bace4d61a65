/*
 * Renders a text layout element as an image. The builder fills the background and then draws the
 * text in a rectangle worked out from the measured text size, the element padding and the
 * alignment. GetPosPrintImage treats the text "@@cutpaper" as a marker and returns a PosPrintImage
 * with no image and the flag set to true. GetImage always draws.
 */
using System;

using UFIDA.Retail.Utility;
using System.Drawing;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class TextLayoutElementImageBuilder : LayoutElementImageBuilder
    {
        TextLayoutElement textLayoutElement;
               
        public TextLayoutElementImageBuilder(TextLayoutElement textLayoutElement)
        {
            this.textLayoutElement = textLayoutElement;
        }
        #region 取得图片
        /// <summary>
        /// 取得用于打印的图片
        /// </summary>
        public override PosPrintImage GetPosPrintImage()
        {
            PosPrintImage posPrintimage = null;
            // The comparison ignores case, so "@@CutPaper" also matches.
            if (string.Compare(this.textLayoutElement.Text, "@@cutpaper", true) != 0)
            {
                Image image = this.CreateImage(textLayoutElement.Width, textLayoutElement.Height);
                Graphics g = Graphics.FromImage(image);
                // Filling the whole bitmap first paints the padding area in BackColor as well.
                g.FillRectangle(new SolidBrush(textLayoutElement.BackColor), 0, 0, image.Width, image.Height);
                DrawText(g, textLayoutElement.Text);
                posPrintimage = new PosPrintImage(image, false);
            }
            else
            {
                posPrintimage = new PosPrintImage(null, true);
            }
            return posPrintimage;
        }

        /// <summary>
        /// 从布局元素取得图片
        /// </summary>
        public override Image GetImage()
        {
            Image image = this.CreateImage(textLayoutElement.Width, textLayoutElement.Height);
            Graphics g = Graphics.FromImage(image);
            g.FillRectangle(new SolidBrush(textLayoutElement.BackColor), 0, 0, image.Width, image.Height);
            DrawText(g, textLayoutElement.Text);
            return image;
        }

        private void DrawText(Graphics g, string text)
        {
            Rectangle rectangle = this.GetRectangle(g);
            StringFormatFlags sff = this.GetStringFormatFlags();
            // No StringFormat flags are set, so GDI+ wraps text that is too wide for the rectangle
            // across lines inside it.
            g.DrawString(text, textLayoutElement.Font,
                new SolidBrush(textLayoutElement.ForeColor),
                rectangle, new StringFormat(sff));
        }

        /// <summary>
        /// The rectangle is either the whole padded window, when the text is too wide, or a box of
        /// the text's measured size placed according to Align.
        /// </summary>
        private Rectangle GetRectangle(Graphics g)
        {
            SizeF size = g.MeasureString(textLayoutElement.Text, textLayoutElement.Font);
            // Convert.ToInt32 rounds, and the +1 makes room for the rounding. A measured size of
            // 50.4 x 14.2 becomes 51 x 15.
            int textRealWidth = Convert.ToInt32(size.Width) + 1;
            int textRealHeight = Convert.ToInt32(size.Height) + 1;

            int widnowWidth = textLayoutElement.Width - ApplicationConstants.DefaultTextLayoutElementPadding * 2;
            int widnowHeight = textLayoutElement.Height - ApplicationConstants.DefaultTextLayoutElementPadding * 2;

            int x;
            int y;
            Rectangle rectangle;
            // Text wider than the window gets the full window so that it can wrap. Only the width
            // is checked, so text taller than the window is not handled here.
            if (textRealWidth > widnowWidth)
            {
                x = ApplicationConstants.DefaultTextLayoutElementPadding;
                y = ApplicationConstants.DefaultTextLayoutElementPadding;
                rectangle = new Rectangle(x, y, widnowWidth, widnowHeight);
            }
            else
            {
                switch (this.textLayoutElement.Align)
                {
                    case TextAlign.Center:
                        // With a 200 x 40 element, padding 2 and text 51 x 15, the window is 196 x
                        // 36. This gives x = 145 / 2 = 72 by integer division and y = 21 / 2 + 2 =
                        // 12. The padding is added to y here but not to x.
                        x = (widnowWidth - textRealWidth) / 2;
                        y = (widnowHeight - textRealHeight) / 2 + ApplicationConstants.DefaultTextLayoutElementPadding;
                        break;
                    case TextAlign.Right:
                        // Right alignment puts the text's right edge at the inner edge of the
                        // right padding.
                        x = (widnowWidth - textRealWidth) + ApplicationConstants.DefaultTextLayoutElementPadding;
                        y = (widnowHeight - textRealHeight) / 2 + ApplicationConstants.DefaultTextLayoutElementPadding;
                        break;
                    // Left is the default for any other Align value.
                    default:
                        x = ApplicationConstants.DefaultTextLayoutElementPadding;
                        y = (widnowHeight - textRealHeight) / 2 + ApplicationConstants.DefaultTextLayoutElementPadding;
                        break;
                }


                rectangle = new Rectangle(x, y, textRealWidth, textRealHeight);
            }

            return rectangle;
        }

        private StringFormatFlags GetStringFormatFlags()
        {
            StringFormatFlags sff = 0;
            return sff;
        }
        #endregion
    }
}
