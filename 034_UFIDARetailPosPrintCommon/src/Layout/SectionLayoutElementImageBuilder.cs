/*
 * Renders a section element as its children's images stacked vertically in child order, on a
 * canvas filled with the section's back color. Children without an image are skipped. The canvas
 * is as wide as the widest child and as tall as all the children together.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class SectionLayoutElementImageBuilder:LayoutElementImageBuilder
    {
        private SectionLayoutElement sectionLayoutElement;
        public SectionLayoutElementImageBuilder(SectionLayoutElement sectionLayoutElement)
        {
            this.sectionLayoutElement = sectionLayoutElement;
        }

        public override Image GetImage()
        {
            List<Image> sectionImages = new List<Image>();
            foreach (ILayoutElement child in this.sectionLayoutElement.Children)
            {
                Image sectionImage = child.GetImage();
                if (sectionImage != null)
                {
                    sectionImages.Add(sectionImage);
                }
            }

            int sectionImageWidth = 0;
            int sectionImageHeight = 0;
            foreach (Image sectionImage in sectionImages)
            {
                // The section's own width plays no part here: children 200 and 180 wide give a
                // 200-wide image.
                sectionImageWidth = System.Math.Max(sectionImageWidth, sectionImage.Width);
                sectionImageHeight += sectionImage.Height;
            }

            // Null is returned only when both totals are zero, which includes the case where no
            // child yields an image.
            if (sectionImageWidth == 0 && sectionImageHeight == 0)
            {
                return null;
            }

            Image sectionLayoutImage = CreateImage(sectionImageWidth, sectionImageHeight);
            using (Graphics graphics = Graphics.FromImage(sectionLayoutImage))
            {
                graphics.FillRectangle(new SolidBrush(this.sectionLayoutElement.BackColor), 0, 0, sectionLayoutImage.Width, sectionLayoutImage.Height);
                int dy = 0;
                foreach (Image sectionImage in sectionImages)
                {
                    // Each child is drawn at its own size and aligned left, with dy moving down by
                    // that child's height.
                    graphics.DrawImage(sectionImage, 0, dy, sectionImage.Width, sectionImage.Height);
                    dy += sectionImage.Height;
                }
                return sectionLayoutImage;
            }
        }
    }
}
