/*
 * Models a report layout as a tree of section elements under one root, serialized to and from a
 * Layout XML node and rendered as text, images or a mix. When Height is 0, each output method
 * walks the visible sections itself; any other Height hands the whole job to FormatPrintHelper.
 * For POS image output, the sections' bitmaps can be interleaved with "#paging" markers or tiled
 * side by side into label strips, using the per-label row count gathered while loading XML. The
 * section data filler, also here, expands each section's template children into one filled copy
 * per source-table row before this output is built.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Utility;
using UFIDA.Retail.PosPrint.Common.ValueParse;
using System.Drawing;
using System.Data;
using System.Drawing.Printing;
using System.Configuration;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class ReportLayoutElement : LayoutElement
    {
        private int height = 0;
        private int printLineCount = 0;
        /// <summary>
        /// This is the total of the child counts of every section loaded by FromXmlNode, used as
        /// the number of rows that make up one label. It is only added to, never reset.
        /// </summary>
        private int pageRow = 0;        // sectionLayout 中有多少行 layoutElement

        [UDisplayName("RES_STR_INFO_0031", "宽度")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public int Width
        {
            get { return width; }
            set { width = value; }
        }

        [UCategory("RES_STR_INFO_0027", "外观")]
        [UDisplayName("RES_STR_INFO_0032", "高度")]
        public int Height
        {
            get { return height; }
            set { height = value; }
        }

        [UCategory("RES_STR_INFO_0027", "外观")]
        [UDisplayName("RES_STR_INFO_0040", "打印行数")]
        public int PrintLineCount
        {
            get { return printLineCount; }
            set { printLineCount = value; }
        }

        [UDisplayName("RES_STR_INFO_0041", "是否打印小计")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public bool IsPrintBrief
        {
            get { return isPrintBrief; }
            set { isPrintBrief = value; }
        }

        /// <summary>
        /// Defaults to true, matching the default FromXmlNode uses when the attribute is absent.
        /// </summary>
        private bool isPrintBrief = true;

        private int width = ApplicationConstants.DefaultReportLayoutElementWidth;

        public ReportLayoutElement()
        {
            Children = new List<ILayoutElement>();
        }

        public override XmlNode ToXmlNode(XmlDocument xdTemplate)
        {
            // Width, Height and PrintLineCount are written only when they differ from the defaults
            // FromXmlNode falls back to, so a saved and reloaded layout keeps the same values.
            // IsPrintBrief is always written.
            XmlNode xnTemplate = xdTemplate.CreateElement("Layout");
            if (this.Width != ApplicationConstants.DefaultReportLayoutElementWidth)
                XmlHelper.AddAttribute(xdTemplate, xnTemplate, "Width", this.Width.ToString());

            if (this.Height != 0)
                XmlHelper.AddAttribute(xdTemplate, xnTemplate, "Height", this.Height.ToString());

            if (this.PrintLineCount != 0)
                XmlHelper.AddAttribute(xdTemplate, xnTemplate, "PrintLineCount", this.PrintLineCount.ToString());

            XmlHelper.AddAttribute(xdTemplate, xnTemplate, "IsPrintBrief", isPrintBrief.ToString());
            foreach (LayoutElement le in this.Children)
            {
                XmlNode xn = le.ToXmlNode(xdTemplate);
                xnTemplate.AppendChild(xn);
            }
            return xnTemplate;
        }

        public override void FromXmlNode(XmlNode xnLayout)
        {
            if (xnLayout == null)
                return;

            this.Width = XmlHelper.GetIntergerAttributeValue(xnLayout, "Width", ApplicationConstants.DefaultReportLayoutElementWidth);
            this.Height = XmlHelper.GetIntergerAttributeValue(xnLayout, "Height", 0);
            this.PrintLineCount = XmlHelper.GetIntergerAttributeValue(xnLayout, "PrintLineCount", 0);
            this.IsPrintBrief = Convert.ToBoolean(XmlHelper.GetAttributeValue(xnLayout, "IsPrintBrief", bool.TrueString));

            // Each child node becomes a layout element via the factory and is appended to the
            // existing Children without clearing them first.
            foreach (XmlNode xnSection in xnLayout.ChildNodes)
            {
                LayoutElement le = LayoutElementFactory.GetLayoutElement(xnSection);
                le.Parent = this;
                Children.Add(le);
                pageRow += le.Children.Count;   // sectionLayout 中有多少行 layoutElement
            }
        }

        public event EventHandler WidthChangedEvent;
        /// <summary>
        /// Raises WidthChangedEvent only when there is a subscriber; setting Width does not raise
        /// it by itself.
        /// </summary>
        public void FireChangeWidth()
        {
             if( WidthChangedEvent != null )
                WidthChangedEvent(this, new EventArgs());
        }

        protected override LayoutElementImageBuilder GetLayoutImageBuilder()
        {
            return new ReportLayoutElementImageBuilder(this);
        }

        protected override LayoutElementDataFiller GetLayoutDataFiller()
        {
            return new ReportLayoutElementDataFiller(this);
        }

        protected override LayoutElementPrintTextBuilder GetLayoutElmentPrintTextBuilder()
        {
            return new ReportLayoutElementPrintTextBuilder(this);
        }

        internal string GetPrintText(IValueParseContext context)
        {
            // Zero Height means the plain text of the element; a nonzero Height switches to
            // FormatPrintHelper's layout.
            if (height == 0)
            {
                return this.GetPrintText();
            }
            else
            {
                FormatPrintHelper fph = FormatPrintHelper.Instance;
                return fph.TextPrint(context, this);
            }
        }

        internal List<object> GetPrintTextAndImage(IValueParseContext context)
        {
            List<object> result = new List<object>();
            if (height == 0)
            {
                string printText;
                // Children are cast to SectionLayoutElement, so any other child type makes this
                // loop throw.
                foreach (SectionLayoutElement le in this.Children)
                {
                    if (le.Visible == true)
                    {
                        if (le.HasImageLayoutElement())
                        {// 该部分是图片
                            string text = string.Empty;
                            foreach (RowLayoutElement rowle in le.Children)
                            {
                                if (rowle != null)
                                {
                                    if (rowle.HasImageLayoutElement())
                                    {
                                        Image image = rowle.GetImage();
                                        result.Add(image);
                                    }
                                    else
                                    {
                                        // Text rows inside an image section are added as their own
                                        // entries, without merging into a preceding string.
                                        text = rowle.GetPrintText();
                                        result.Add(text);
                                    }
                                }
                            }
                            continue;
                        }
                        printText = le.GetPrintText();
                        // Consecutive text parts are merged into one string separated by CRLF. For
                        // text sections A and B, then an image section with rows [image, C], then
                        // text D, the result is ["A\r\nB", image, "C\r\nD"], because row C becomes
                        // the last string entry that D joins.
                        if (result.Count > 0 && result[result.Count - 1] is string)
                        {
                            result[result.Count - 1] += "\r\n" + printText;
                        }
                        else
                        {
                            result.Add(printText);
                        }
                    }
                }
            }
            else
            {
                FormatPrintHelper fph = FormatPrintHelper.Instance;
                result = fph.TextAndImagePrint(context, this);
            }
            return result;
        }

        internal List<Image> GetPrintImages(IValueParseContext context)
        {
            List<Image> result = new List<Image>();
            if (height == 0)
            {
                List<Image> images;
                foreach (SectionLayoutElement le in this.Children)
                {
                    if (le.Visible == true)
                    {
                        images = le.GetPrintImages();
                        foreach (Image image in images)
                        {
                            // Null images returned by a section are dropped.
                            if (image != null)
                            {
                                result.Add(image);
                            }
                        }
                    }
                }
            }
            else
            {
                FormatPrintHelper fph = FormatPrintHelper.Instance;
                result = fph.ImagePrint(context, this);
            }
            return result;
        }

        internal List<object> GetPosPrintImages(IValueParseContext context)
        {
            List<object> result = new List<object>();
            if (this.height == 0)
            {
                List<object> images;
                foreach (SectionLayoutElement le in this.Children)
                {
                    if (le.Visible == true)
                    {
                        images = le.GetPosPrintImages();
                        // newImages keeps the section's original sequence, while images, the list
                        // the section returned, is cleared and refilled.
                        List<object> newImages = new List<object>();
                        newImages.AddRange(images);
                        try
                        {
                            images.Clear();
                            // With label printing on, a "#paging" marker follows every pageRow-th
                            // image except the first and the last. With pageRow 2 and six images
                            // the sequence is 0, 1, #paging, 2, 3, #paging, 4, 5.
                            if (context.TemplateDocument.GetPrintLabel())
                            {
                                for (int i = 0; i < newImages.Count; i++)
                                {
                                    images.Add(newImages[i]);
                                    if (i != 0 && i != newImages.Count - 1 && (i + 1) % this.pageRow == 0)
                                    {
                                        images.Add("#paging");
                                    }
                                }
                            }
                            else
                            {
                                // Otherwise labels are fitted onto the default paper of the
                                // printer named by the POSPrinter app setting.
                                PrintDocument pd = new PrintDocument();
                                pd.PrinterSettings.PrinterName = ConfigurationManager.AppSettings["POSPrinter"];
                                PaperSize ps = new PaperSize();
                                ps = pd.DefaultPageSettings.PaperSize;
                                // sumHeight is the height of one label, made of the first pageRow
                                // entries stacked, and each of those entries is cast to Bitmap.
                                int sumHeight = 0;
                                for (int i = 0; i < this.pageRow; i++)
                                {
                                    Bitmap b = (Bitmap)newImages[i];
                                    sumHeight = sumHeight + b.Height;
                                }
                                // row is the integer count of labels that fit down the page, and
                                // labelCount is the count that fits across at Width each.
                                // sumBitmap is the number of labels and pageCount the number of
                                // label rows needed. For example, 8 images with pageRow 2 give 4
                                // labels, and with labelCount 2 that is 2 label rows.
                                int row = Convert.ToInt32(Math.Floor(Convert.ToDecimal(ps.Height / sumHeight)));
                                int labelCount = Convert.ToInt32(Math.Floor(Convert.ToDecimal(ps.Width / this.Width)));
                                decimal sumBitmap = newImages.Count / this.pageRow;
                                int pageCount = Convert.ToInt32(Math.Ceiling(sumBitmap / labelCount));

                                //一张图片打印纸上可打印多行或者多列，多行不拼接，多列拼接一起打印
                                if (sumBitmap > row && labelCount > 1)
                                {
                                    decimal sumok = pageCount * this.pageRow;
                                    for (int i = 0; i < sumok; i++)
                                    {
                                        Bitmap[] bits = new Bitmap[labelCount];
                                        //每行开始拼接
                                        for (int j = 0; j < labelCount; j++)
                                        {
                                            // Strip i joins the images at i, i + sumok, i + 2 ×
                                            // sumok and so on. Continuing the example, sumok is 4
                                            // and the strips pair images 0 and 4, 1 and 5, 2 and
                                            // 6, 3 and 7; an index past the end leaves its slot
                                            // null.
                                            int index = Convert.ToInt32(i + Math.Ceiling(sumok) * j);
                                            if (index <= newImages.Count - 1 && newImages[index] != null)
                                                bits[j] = (Bitmap)newImages[index];
                                        }
                                        images.Add(this.MergerImg(bits));   //开始拼接
                                        // A "#paging" marker follows every row × pageRow strips,
                                        // except after the first and the last strip.
                                        if (i != 0 && i != sumok - 1 && (i + 1) % (row * this.pageRow) == 0)
                                        {
                                            images.Add("#paging");
                                        }
                                    }
                                }
                                else
                                {
                                    images.AddRange(newImages);
                                }
                            }
                        }
                        catch
                        {
                            // On any failure the original images are used, but only if nothing has
                            // been added to images yet.
                            if (images.Count == 0)
                            {
                                images.AddRange(newImages);
                            }
                        }

                        // Null entries are dropped before joining the result.
                        foreach (object image in images)
                        {
                            if (image != null)
                                result.Add(image);
                        }
                    }
                }
            }
            else
            {
                FormatPrintHelper fph = FormatPrintHelper.Instance;
                result = fph.ImagePosPrint(context, this);
            }

            return result;
        }

        //拼接一行打印的图片
        private Bitmap MergerImg(params Bitmap[] maps)
        {
            // Each bitmap is drawn at x = i × Width on a white canvas that is n × Width wide and
            // as tall as the first bitmap; null slots stay white.
            int n = maps.Length;
            Bitmap backGroundImg = new Bitmap(n * this.Width, maps[0].Height);
            if (n > 0)
            {
                Graphics g = Graphics.FromImage(backGroundImg);
                g.Clear(Color.White);
                for (int i = 0; i < n; i++)
                {
                    if (maps[i] != null)
                        g.DrawImage(maps[i], i * this.Width, 0, maps[i].Width, maps[i].Height);
                }
                g.Dispose();
            }
            return backGroundImg;
        }
    }

    /// <summary>
    /// Fills a section from its data source by duplicating its template children once per source
    /// row.
    /// </summary>
    public class SectionLayoutElementDataFiller : LayoutElementDataFiller
    {
        // SectionLayoutElement    --> <section> 的layoutElement
        private SectionLayoutElement sectionLayoutElement;

        public SectionLayoutElementDataFiller(SectionLayoutElement sectionLayoutElement)
        {
            this.sectionLayoutElement = sectionLayoutElement;
        }

        public override void FillData(IValueParseContext context)
        {
            #region 小节的显示逻辑
            // IsHidden forces the section invisible. Otherwise a nonempty HiddenFormula, evaluated
            // with the row index at 0, hides the section when it is true. With neither, Visible
            // keeps its current value.
            if (sectionLayoutElement.IsHidden)
            {
                sectionLayoutElement.Visible = !sectionLayoutElement.IsHidden;
            }
            else if (!string.IsNullOrEmpty(sectionLayoutElement.HiddenFormula))
            {
                FunctionParser fp = FunctionParserFactory.GetValueParser(sectionLayoutElement.HiddenFormula, context);
                context.CurrentRowIndex = 0;
                sectionLayoutElement.Visible = !Convert.ToBoolean(fp.Parse());
            }
            #endregion

            if (sectionLayoutElement.Visible)
            {
                DataTable sourceTable = GetDataTable(context);
                var newChildren = new List<ILayoutElement>();
                // With a table, each row yields one copy of every template child, filled with
                // CurrentRowIndex at that row; a table with zero rows leaves the section with no
                // children. Without a table, a single set of copies is filled at row 0.
                if (sourceTable != null)
                {
                    // 数据源中有几行数据则添加几组 layoutElement
                    for (int i = 0; i < sourceTable.Rows.Count; i++)
                    {
                        context.CurrentRowIndex = i;
                        foreach (ILayoutElement le in sectionLayoutElement.Children)
                        {
                            ILayoutElement newLe = le.Copy();
                            // Copies take the template's parent so they attach to the same
                            // section.
                            newLe.Parent = le.Parent;
                            newLe.FillData(context);
                            newChildren.Add(newLe);
                        }
                    }
                }
                else
                {
                    context.CurrentRowIndex = 0;
                    foreach (ILayoutElement le in sectionLayoutElement.Children)
                    {
                        ILayoutElement newLe = le.Copy();
                        newLe.Parent = le.Parent;
                        newLe.FillData(context);
                        newChildren.Add(newLe);
                    }
                }
                //由于foreach中不能执行集合的add、remove操作，否则会报错，所以加入此环节进行更新
                sectionLayoutElement.Children = newChildren;
            }
        }

        /// <summary>
        /// Returns null when the named data source or table is not found, which FillData treats as
        /// a single pass at row 0.
        /// </summary>
        private DataTable GetDataTable(IValueParseContext context)
        {
            string indataSourceName = sectionLayoutElement.DataSourceName;
            IReportDataSource rds = context.TemplateDocument.GetDataSource(indataSourceName);
            if (rds == null)
                return null;

            string tableName = sectionLayoutElement.TableName;
            IReportDataSourceTable rdst = rds.GetTable(tableName);
            if (rdst == null)
                return null;

            DataTable result = rdst.GetSourceTable(context);
            return result;
        }
    }
}
