/*
 * Describes a line element of a print template through its line width, segment length, gap length,
 * text, color and font, and saves and loads it as XML. Each setting starts at an application-wide
 * default. ToXmlNode writes an attribute only when a value differs from its default, and
 * FromXmlNode falls back to that same default when an attribute is absent, so the two round-trip.
 * Image building, data filling and print-text output go to builder objects that the overrides at
 * the end create for this element.
 */
using System;
using System.Drawing.Design;
using System.ComponentModel.Design;
using System.Drawing;
using UFIDA.Retail.PosPrint.Utility;
using System.Xml;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Common;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class LineLayoutElement : LayoutElement ,IChildLayoutElement
    {
        /// <summary>
        /// ForeColor starts from the text element's default color, not from a line-specific one.
        /// </summary>
        private Color foreColor = ApplicationConstants.DefaultTextLayoutElementForeColor;
        private string text = ApplicationConstants.DefaultLineLayoutElementText;//线元素的文本内容
        private int lineWidth = ApplicationConstants.DefaultLineLayoutElementLineWidth;//线元素的宽度
        private int lineSplitWidth = ApplicationConstants.DefaultLineLayoutElementLineSplitWidth;//线元素的线段长度
        private int lineSeparaterWidth = ApplicationConstants.DefaultLineLayoutElementLineSeparaterWidth;//线元素的间隔长度
        private Font font = ApplicationConstants.DefaultFont;//线条文本使用的字体

        [UDisplayName("RES_STR_INFO_0033", "前景色")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public Color ForeColor
        {
            set { foreColor = value; }
            get { return foreColor; }
        }

        [UDisplayName("RES_STR_INFO_0034", "文本")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public string Text
        {
            get { return text; }
            set { text = value; }
        }

        [UDisplayName("RES_STR_INFO_0035", "线条宽度")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public int LineWidth
        {
            get { return lineWidth; }
            set { lineWidth = value; }
        }

        [UDisplayName("RES_STR_INFO_0036", "线段长度")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public int LineSplitWidth
        {
            get { return lineSplitWidth; }
            set { lineSplitWidth = value; }
        }
        [UDisplayName("RES_STR_INFO_0037", "间隔长度")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public int LineSeparaterWidth
        {
            get { return lineSeparaterWidth; }
            set { lineSeparaterWidth = value; }
        }
        [UDisplayName("RES_STR_INFO_0038", "字体")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        [UDescription("RES_STR_INFO_0039", "字体属性只有在图片模式下起作用")]
        public Font Font
        {
            get { return font; }
            set { font = value; }
        }

        public override XmlNode ToXmlNode(XmlDocument xdTemplate)
        {
            if (xdTemplate == null)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0003);
            }

            // The base class builds the element node first; the line-specific attributes below are
            // added to that same node.
            XmlNode xnLayoutElement = base.ToXmlNode(xdTemplate);

            // Width and Height are compared with the line element's own defaults, so a line at its
            // default size writes neither attribute.
            if (Width != ApplicationConstants.DefaultLineLayoutElementWidth)
            {
                XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "Width", Width.ToString());
            }

            if (Height != ApplicationConstants.DefaultLineLayoutElementHeight)
            {
                XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "Height", Height.ToString());
            }
            // Text is compared by value; a text equal to the default is omitted and read back as
            // that default.
            if (Text != ApplicationConstants.DefaultLineLayoutElementText)
            {
                XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "Text", Text);
            }

            if (LineWidth != ApplicationConstants.DefaultLineLayoutElementLineWidth)
            {
                XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "LineWidth", LineWidth.ToString());
            }

            if (LineSplitWidth != ApplicationConstants.DefaultLineLayoutElementLineSplitWidth)
            {
                XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "LineSplitWidth", LineSplitWidth.ToString());
            }

            if (LineSeparaterWidth != ApplicationConstants.DefaultLineLayoutElementLineSeparaterWidth)
            {
                XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "LineSeparaterWidth", LineSeparaterWidth.ToString());
            }
            // This method writes no ForeColor or Font attribute, so values set for those two are
            // not carried by the node it returns.
            return xnLayoutElement;
        }

        public override void FromXmlNode(XmlNode xnLayoutElement)
        {
            // The base reads its attributes first. Width and Height are then set again here,
            // taking the line defaults when absent, so they replace whatever value the base
            // assigned.
            base.FromXmlNode(xnLayoutElement);
            Width = XmlHelper.GetIntergerAttributeValue(xnLayoutElement, "Width", ApplicationConstants.DefaultLineLayoutElementWidth);
            Height = XmlHelper.GetIntergerAttributeValue(xnLayoutElement, "Height", ApplicationConstants.DefaultLineLayoutElementHeight);
            // Each absent attribute resets its property to the default rather than keeping the
            // current value, so loading into a used element gives the same result as loading into
            // a new one.
            Text = XmlHelper.GetAttributeValue(xnLayoutElement, "Text", ApplicationConstants.DefaultLineLayoutElementText);
            LineWidth = XmlHelper.GetIntergerAttributeValue(xnLayoutElement, "LineWidth", ApplicationConstants.DefaultLineLayoutElementLineWidth);
            LineSplitWidth = XmlHelper.GetIntergerAttributeValue(xnLayoutElement, "LineSplitWidth", ApplicationConstants.DefaultLineLayoutElementLineSplitWidth);
            LineSeparaterWidth = XmlHelper.GetIntergerAttributeValue(xnLayoutElement, "LineSeparaterWidth", ApplicationConstants.DefaultLineLayoutElementLineSeparaterWidth);
        }

        /// <summary>
        /// Each of the three overrides returns a new builder bound to this element on every call.
        /// </summary>
        protected override LayoutElementImageBuilder GetLayoutImageBuilder()
        {
            return new LineLayoutElementImageBuilder(this);
        }

        protected override LayoutElementDataFiller GetLayoutDataFiller()
        {
            return new LineLayoutElementDataFiller(this);
        }

        protected override LayoutElementPrintTextBuilder GetLayoutElmentPrintTextBuilder()
        {
            return new LineLayoutElementPrintTextBuilder(this);
        }
    }
}
