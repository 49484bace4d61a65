/*
 * Defines the text element of the receipt layout. It adds display text, a bound value, a data
 * type, a format string, alignment, a font and a foreground colour to the base element.
 * FromXmlNode and ToXmlNode extend the base serialisation. ToXmlNode leaves out attributes that
 * are empty or at their defaults, and FromXmlNode falls back to defaults when they are missing.
 * Rendering, print text and data filling each go to a new text-specific builder or filler bound to
 * this instance.
 */
using System;
using System.Xml;
using UFIDA.Retail.PosPrint.Utility;
using UFIDA.Retail.PosPrint.Interfaces;
using System.ComponentModel;
using System.Drawing;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    /// <summary>
    /// 小票布局文本元素
    /// </summary>
    public class TextLayoutElement : LayoutElement ,IChildLayoutElement
    {
        public TextLayoutElement()
        {

        }

        private string text = ApplicationConstants.DefaultTextLayoutElementText;
        [UDisplayName("RES_STR_INFO_0034", "文本")]
        [System.ComponentModel.Editor("System.ComponentModel.Design.MultilineStringEditor, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", typeof(System.Drawing.Design.UITypeEditor))]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public string Text
        {
            get { return text; }
            set { text = value; }
        }

        private string dataType = ApplicationConstants.DefaultTextLayoutElementDataType;
        [UCategory("RES_STR_INFO_0043", "数据")]
        [UDisplayName("RES_STR_INFO_0050", "类型")]
        public string DataType
        {
            get { return dataType; }
            set { dataType = value; }
        }

        private string value = ApplicationConstants.DefaultTextLayoutElementValue;
        [UCategory("RES_STR_INFO_0027", "外观")]
        [System.ComponentModel.Editor("System.ComponentModel.Design.MultilineStringEditor, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", typeof(System.Drawing.Design.UITypeEditor))]
        [UDisplayName("RES_STR_INFO_0051", "值")]
        public string Value
        {
            get { return value; }
            set { this.value = value; }
        }

        private string format;
        [UDisplayName("RES_STR_INFO_0052", "格式字符串")]
        [UCategory("RES_STR_INFO_0043", "数据")]
        public string Format
        {
            get { return format; }
            set { format = value; }
        }

        private TextAlign align;
        [UDisplayName("RES_STR_INFO_0053", "排列")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public TextAlign Align
        {
            get { return align; }
            set { align = value; }
        }

        /// <summary>
        /// 文字字体
        /// </summary>
        private Font font = ApplicationConstants.DefaultFont;
        [UDisplayName("RES_STR_INFO_0038", "字体")]
        [UDescription("RES_STR_INFO_0039", "字体属性只有在图片模式下起作用")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public Font Font
        {
            get { return font; }
            set { font = value; }
        }

        /// <summary>
        /// 前景色
        /// </summary>
        private Color foreColor = ApplicationConstants.DefaultTextLayoutElementForeColor;
        [UDisplayName("RES_STR_INFO_0033", "前景色")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public Color ForeColor
        {
            get { return foreColor; }
            set { foreColor = value; }
        }

        public override void FromXmlNode(XmlNode xnLayoutElement)
        {
            base.FromXmlNode(xnLayoutElement);
            // Text and Value use the two-argument lookup with no explicit fallback, whereas Format
            // falls back to an empty string and DataType to its default.
            Text = XmlHelper.GetAttributeValue(xnLayoutElement, "Text");
            Value = XmlHelper.GetAttributeValue(xnLayoutElement, "Value");
            Format = XmlHelper.GetAttributeValue(xnLayoutElement, "Format", string.Empty);
            DataType = XmlHelper.GetAttributeValue(xnLayoutElement, "DataType", ApplicationConstants.DefaultTextLayoutElementDataType);
            // Width and Height are read here, not in the base class, and they fall back to the
            // same defaults that ToXmlNode compares against before writing.
            Width = XmlHelper.GetIntergerAttributeValue(xnLayoutElement, "Width", ApplicationConstants.DefaultTextLayoutElementWidth);
            Height = XmlHelper.GetIntergerAttributeValue(xnLayoutElement, "Height", ApplicationConstants.DefaultTextLayoutElementHeight);
            // A missing Align attribute is read as an empty string, which GetAlign maps to Left.
            string alignString = XmlHelper.GetAttributeValue(xnLayoutElement, "Align",string.Empty);
            Align = GetAlign(alignString);

            string fontString = XmlHelper.GetAttributeValue(xnLayoutElement, "Font");
            // The font string is converted with the Font type converter, which is the format
            // ToXmlNode writes. The current font is kept when the attribute is absent.
            if (fontString != null)
            {
                Font = (Font)TypeDescriptor.GetConverter(typeof(Font)).ConvertFromString(fontString);
            }
        }

        /// <summary>
        /// Matching ignores case, so "Center" and "CENTER" both give Center. An empty or unknown
        /// string gives Left.
        /// </summary>
        private TextAlign GetAlign(string alignString)
        {
            switch (alignString.ToLower())
            {
                case "left":
                    return TextAlign.Left;
                case "center":
                    return TextAlign.Center;
                case "right":
                    return TextAlign.Right;
                default:
                    return TextAlign.Left;

            }
        }

        private string GetAlignString(TextAlign align)
        {
            switch (align)
            {
                case TextAlign.Left:
                    return "left";
                case TextAlign.Center:
                    return "center";
                case TextAlign.Right:
                    return "right";
                default:
                    return "left";
            }
        }

        /// <summary>
        /// Each attribute below is written only when it carries information, which keeps saved
        /// templates short. Any attribute written here must have a matching fallback in FromXmlNode
        /// for the round trip used by Copy to hold.
        /// </summary>
        public override XmlNode ToXmlNode(XmlDocument xdTemplate)
        {
            XmlNode node = base.ToXmlNode(xdTemplate);

            if (!string.IsNullOrEmpty(Text))
            {
                XmlHelper.AddAttribute(xdTemplate, node, "Text", Text);
            }

            if (!string.IsNullOrEmpty(Value))
            {
                XmlHelper.AddAttribute(xdTemplate, node, "Value", Value);
            }

            if (!string.IsNullOrEmpty(Format))
            {
                XmlHelper.AddAttribute(xdTemplate, node, "Format", Format);
            }

            // DataType, Align, Width and Height are written only when they differ from the
            // ApplicationConstants defaults.
            if (DataType != ApplicationConstants.DefaultTextLayoutElementDataType)
            {
                XmlHelper.AddAttribute(xdTemplate, node, "DataType", DataType);
            }

            if (Align != ApplicationConstants.DefaultTextLayoutElementTextAlign)
            {
                XmlHelper.AddAttribute(xdTemplate, node, "Align", GetAlignString(Align));
            }

            if (Width != ApplicationConstants.DefaultTextLayoutElementWidth)
            {
                XmlHelper.AddAttribute(xdTemplate, node, "Width", Width.ToString());
            }

            if (Height != ApplicationConstants.DefaultTextLayoutElementHeight)
            {
                XmlHelper.AddAttribute(xdTemplate, node, "Height", Height.ToString());
            }

            // A null font is never written, so FromXmlNode keeps the default font on load.
            if (Font != null && !Font.Equals(ApplicationConstants.DefaultFont))
            {
                string fontString = TypeDescriptor.GetConverter(typeof(Font)).ConvertToString(Font);
                XmlHelper.AddAttribute(xdTemplate, node, "Font", fontString);
            }

            return node;
        }

        /// <summary>
        /// A new builder is created on every call, so rendering always reads the element's current
        /// properties.
        /// </summary>
        protected override LayoutElementImageBuilder GetLayoutImageBuilder()
        {
            return new TextLayoutElementImageBuilder(this);
        }

        public override void FillData(IValueParseContext context)
        {
            base.FillData(context);
        }

        protected override LayoutElementDataFiller GetLayoutDataFiller()
        {
            return new TextLayoutElementDataFiller(this);
        }

        protected override LayoutElementPrintTextBuilder GetLayoutElmentPrintTextBuilder()
        {
            return new TextLayoutElementPrintTextBuilder(this);
        }
    }
}
