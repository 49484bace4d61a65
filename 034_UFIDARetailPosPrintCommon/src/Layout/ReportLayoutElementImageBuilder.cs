/*
 * Renders a report element by stacking the images of its children from top to bottom into one
 * image. Children that produce no image are skipped. The result is as wide as the widest child or
 * the element's own Width, whichever is larger, and as tall as all child heights added together.
 * The canvas is filled with the element's back color, the children are drawn at the left edge, and
 * a border is drawn last.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class ReportLayoutElementImageBuilder : LayoutElementImageBuilder
    {
        private ReportLayoutElement reportLayoutElement;
        private Color backColor = Color.White;

        public ReportLayoutElementImageBuilder(ReportLayoutElement reportLayoutElement)
        {
            this.reportLayoutElement = reportLayoutElement;
        }
        public override System.Drawing.Image GetImage()
        {
            //首先获取子元素图片
            List<Image> reportImages = new List<Image>();
            foreach (ILayoutElement child in this.reportLayoutElement.Children)
            {
                Image reportImage = child.GetImage();
                if (reportImage != null)
                {
                    reportImages.Add(reportImage);
                }
            }

            //计算Report的图片尺寸
            int reportImageWidth = 0;
            int reportImageHeight = 0;
            foreach (Image reportImage in reportImages)
            {
                reportImageWidth = System.Math.Max(reportImageWidth, reportImage.Width);
                reportImageHeight += reportImage.Height;
            }
            // Example: children of 300x40 and 250x60 on an element of Width 320 give a 320x100
            // image.
            reportImageWidth = System.Math.Max(reportImageWidth, this.reportLayoutElement.Width);

            // Null is returned when the children add no height or the width comes out as zero.
            if (reportImageHeight == 0 || reportImageWidth == 0)
            {
                return null;
            }

            Image reportLayoutImage = CreateImage(reportImageWidth, reportImageHeight);
            using (Graphics graphics = Graphics.FromImage(reportLayoutImage))
            {
                graphics.FillRectangle(new SolidBrush(this.reportLayoutElement.BackColor), 0, 0, reportLayoutImage.Width, reportLayoutImage.Height);
                // dy advances by each child's height, so each child starts where the previous one
                // ended.
                int dy = 0;
                foreach (Image reportImage in reportImages)
                {
                    graphics.DrawImage(reportImage, 0, dy, reportImage.Width, reportImage.Height);
                    dy += reportImage.Height;
                }
                DrawBorder(reportLayoutImage, graphics, reportImageHeight);
                return reportLayoutImage;
            }
        }

        /// <summary>
        /// The border uses this builder's BackColor, which is white unless set, with a 2-pixel pen,
        /// and it spans the element's Width rather than the image width.
        /// </summary>
        private void DrawBorder(Image layoutImage, Graphics g, int reportImageHeight)
        {
            Pen pen = new Pen(new SolidBrush(BackColor), 2);
            g.DrawRectangle(pen, 0, 0, this.reportLayoutElement.Width, reportImageHeight);
        }
        public Color BackColor
        {
            get { return backColor; }
            set { backColor = value; }
        }
    }
}
