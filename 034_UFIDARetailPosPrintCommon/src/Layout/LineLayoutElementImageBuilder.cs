/*
 * Draws a dashed horizontal line, centred vertically, into an image sized to the line element.
 */
using System.Drawing;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class LineLayoutElementImageBuilder : LayoutElementImageBuilder
    {
        LineLayoutElement lineLayoutElement;

        public LineLayoutElementImageBuilder(LineLayoutElement lineLayoutElement)
        {
            this.lineLayoutElement = lineLayoutElement;
        }

        public override Image GetImage()
        {
            Image image = this.CreateImage(lineLayoutElement.Width, lineLayoutElement.Height);
            Graphics graphics = Graphics.FromImage(image);
            this.DrawLine(graphics);
            return image;
        }

        private void DrawLine(Graphics graphics)
        {
            // Centres the stroke. For example, Height 10 and LineWidth 2 give y = 4.
            int y = (lineLayoutElement.Height - lineLayoutElement.LineWidth) / 2;
            Pen pen = new Pen(lineLayoutElement.ForeColor, lineLayoutElement.LineWidth);
            // Each step draws a dash LineSplitWidth long and then skips a gap LineSeparaterWidth
            // long. With Width 20, dash 5 and gap 3, dashes start at 0, 8 and 16, and the image
            // clips the last one. The two widths must add up to more than zero, or startX never
            // moves.
            for (int startX = 0; startX < lineLayoutElement.Width; )
            {
                Point p1 = new Point(startX, y);
                Point p2 = new Point(startX + lineLayoutElement.LineSplitWidth, y);
                graphics.DrawLine(pen, p1, p2);
                startX = startX + lineLayoutElement.LineSplitWidth + lineLayoutElement.LineSeparaterWidth;
            }
        }
    }
}
