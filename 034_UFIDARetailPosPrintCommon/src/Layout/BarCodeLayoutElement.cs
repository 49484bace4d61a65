/*
 * A receipt layout element that stores the text to encode (Value) and the barcode encoding (Type).
 * It reads and writes these, along with its width and height, as XML attributes on its template
 * node. Image building, data filling and print-text building are handed to barcode-specific
 * helpers created by the three overrides at the end.
 */
using System;
using System.ComponentModel;
using System.Xml;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Utility;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    /// <summary>
    /// 小票布局条形码元素：Value 解析后的文本按 Type 编码成条码图片
    /// </summary>
    public class BarCodeLayoutElement : LayoutElement, IChildLayoutElement
    {
        /// <summary>
        /// Hidden from the property grid and neither written to nor read from XML, so it keeps its
        /// default after a template loads.
        /// </summary>
        private string text = ApplicationConstants.DefaultTextLayoutElementText;

        [Browsable(false)]
        public string Text
        {
            get { return text; }
            set { text = value; }
        }

        private string value = ApplicationConstants.DefaultTextLayoutElementValue;

        [UDisplayName("RES_STR_INFO_0051", "值")]
        [UCategory("RES_STR_INFO_0043", "数据")]
        public string Value
        {
            get { return this.value; }
            set { this.value = value; }
        }

        private BarCodeEncode type = BarCodeEncode.Code128B;

        [UDisplayName("RES_STR_INFO_0050", "类型")]
        [UCategory("RES_STR_INFO_0043", "数据")]
        public BarCodeEncode Type
        {
            get { return type; }
            set { type = value; }
        }

        public override void FromXmlNode(XmlNode xnLayoutElement)
        {
            base.FromXmlNode(xnLayoutElement);
            Value = XmlHelper.GetAttributeValue(xnLayoutElement, "Value", string.Empty);
            // Parsing ignores case. A missing attribute gives Code128B, while a name that is not a
            // BarCodeEncode member throws ArgumentException and stops the load.
            Type = (BarCodeEncode)Enum.Parse(typeof(BarCodeEncode), XmlHelper.GetAttributeValue(xnLayoutElement, "Type", BarCodeEncode.Code128B.ToString()), true);
            // Width and Height fall back to the image element defaults when the attributes are
            // absent.
            Width = XmlHelper.GetIntergerAttributeValue(xnLayoutElement, "Width", ApplicationConstants.DefaultImageLayoutElementWidth);
            Height = XmlHelper.GetIntergerAttributeValue(xnLayoutElement, "Height", ApplicationConstants.DefaultImageLayoutElementHeight);
        }

        public override XmlNode ToXmlNode(XmlDocument xdTemplate)
        {
            XmlNode xnLayoutElement = base.ToXmlNode(xdTemplate);
            // All four attributes are written every time, so FromXmlNode reads back exactly these
            // values.
            XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "Value", Value);
            XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "Type", Type.ToString());
            XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "Width", Width.ToString());
            XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "Height", Height.ToString());
            return xnLayoutElement;
        }

        /// <summary>
        /// Each of the three overrides returns a new helper bound to this element.
        /// </summary>
        protected override LayoutElementImageBuilder GetLayoutImageBuilder()
        {
            return new BarCodeLayoutElementImageBuilder(this);
        }

        protected override LayoutElementDataFiller GetLayoutDataFiller()
        {
            return new BarCodeLayoutElementDataFiller(this);
        }

        protected override LayoutElementPrintTextBuilder GetLayoutElmentPrintTextBuilder()
        {
            return new BarCodeLayoutElementPrintTextBuilder(this);
        }
    }
}
