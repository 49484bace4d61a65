/*
 * Produces the text form of a separator line by repeating the first character of the element's
 * Text as many times as fit across the element's width, using the configured per-letter pixel
 * width.
 */
using System;
using System.Drawing;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class LineLayoutElementPrintTextBuilder : LayoutElementPrintTextBuilder
    {
        private LineLayoutElement lineLayoutElement;
        public LineLayoutElementPrintTextBuilder(LineLayoutElement lineLayoutElement)
        {
            this.lineLayoutElement = lineLayoutElement;
        }

        public override String GetPrintText()
        {
            Image image = lineLayoutElement.GetImage();
            Graphics g = Graphics.FromImage(image);

            String text = lineLayoutElement.Text;
            float letterWidth = PosPrintConfig.Instance.LetterFixel;
            // Width divided by letter width is rounded to the nearest integer, with ties going to
            // even. For example, 300 / 8 = 37.5 gives 38 characters. Text must contain at least
            // one character, because text[0] is read.
            int letterCount = Convert.ToInt32(lineLayoutElement.Width/letterWidth);
            String printText = String.Empty.PadLeft(letterCount, Convert.ToChar(text[0]));
            return printText;
        }
    }
}
