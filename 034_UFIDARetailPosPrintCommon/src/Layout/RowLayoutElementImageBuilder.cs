/*
 * Renders a row as one image by placing its children's images side by side, left to right, in
 * child order. Children whose image is null are skipped, and the row is as wide as the sum of the
 * child widths and as tall as the tallest child.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class RowLayoutElementImageBuilder : LayoutElementImageBuilder
    {
        RowLayoutElement rowLayoutElement;
        public RowLayoutElementImageBuilder(RowLayoutElement rowLayoutElement)
        {
            this.rowLayoutElement = rowLayoutElement;
        }

        public override Image GetImage()
        {
            List<Image> imgs = new List<Image>();
            foreach (LayoutElement ele in rowLayoutElement.Children)
            {
                Image img = ele.GetImage();
                if (img != null)
                {
                    imgs.Add(img);
                }
            }

            int imgsWidth = 0;
            int imgsMaxHeight = 0;
            foreach (Image img in imgs)
            {
                imgsMaxHeight = System.Math.Max(imgsMaxHeight, img.Height);
                imgsWidth += img.Width;
            }

            // Null comes back only when both totals are zero, for example when every child
            // returned null.
            if (imgsWidth == 0 && imgsMaxHeight == 0)
            {
                return null;
            }

            Image imgRow = CreateImage(imgsWidth, imgsMaxHeight);
            Graphics g = Graphics.FromImage(imgRow);
            g.FillRectangle(new SolidBrush(this.rowLayoutElement.BackColor), 0, 0,  imgRow.Width, imgRow.Height);
            //起点的X坐标，从左往右
            int caretX = 0;
            foreach (Image img in imgs)
            {
                // Each child is drawn top-aligned at the running X: widths 100 and 50 with heights
                // 20 and 30 give a 150×30 row, with the second image at X=100 and background below
                // the shorter one.
                g.DrawImage(img, caretX, 0, img.Width, img.Height);
                caretX += img.Width;
            }

            return imgRow;
        }
    }
}
