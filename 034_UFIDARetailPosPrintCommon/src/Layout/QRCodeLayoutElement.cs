/*
 * Layout element for a QR code whose content is held in Value. It persists Value, Width and Height
 * as XML attributes, added on top of whatever the base element writes and reads. It returns
 * QR-specific builder objects for image rendering, data filling and print-text building through
 * the base class's factory overrides. Text is hidden from property grids and is not written to or
 * read from XML in this class.
 */
using System;
using System.ComponentModel;
using ThoughtWorks.QRCode;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Utility;
using System.Xml;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class QRCodeLayoutElement : LayoutElement, IChildLayoutElement
    {
        private String text = ApplicationConstants.DefaultTextLayoutElementText;

        /// <summary>
        /// Browsable(false) keeps Text out of the property grid, so Value is the only content
        /// property shown there.
        /// </summary>
        [Browsable(false)]
        public String Text
        {
            get { return text; }
            set { text = value; }
        }
        private String value = ApplicationConstants.DefaultTextLayoutElementValue;

        [UDisplayName("RES_STR_INFO_0051", "值")]
        [UCategory("RES_STR_INFO_0043", "数据")]
        [Editor("System.ComponentModel.Design.MultilineStringEditor, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", typeof(System.Drawing.Design.UITypeEditor))]
        public String Value
        {
            get { return this.value; }
            set { this.value = value; }
        }

        #region override methods
        public override void FromXmlNode(XmlNode xnLayoutElement)
        {
            // The base attributes are read first. Width and Height read here then replace whatever
            // the base set, with the text-element defaults of 72 and 20 passed as fallbacks.
            base.FromXmlNode(xnLayoutElement);
            Value = XmlHelper.GetAttributeValue(xnLayoutElement, "Value");
            Width = XmlHelper.GetIntergerAttributeValue(xnLayoutElement, "Width", ApplicationConstants.DefaultTextLayoutElementWidth);
            Height = XmlHelper.GetIntergerAttributeValue(xnLayoutElement, "Height", ApplicationConstants.DefaultTextLayoutElementHeight);
        }

        public override XmlNode ToXmlNode(XmlDocument xdTemplate)
        {
            XmlNode xnLayoutElement = base.ToXmlNode(xdTemplate);
            // These three attributes are added to the node the base built. They use the same names
            // FromXmlNode reads, so a write-then-read round trip restores Value, Width and Height.
            XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "Value", Value);
            XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "Width", Width.ToString());
            XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "Height", Height.ToString());
            return xnLayoutElement;
        }

        /// <summary>
        /// Each factory call creates a new builder bound to this instance, and none is cached.
        /// </summary>
        protected override LayoutElementImageBuilder GetLayoutImageBuilder()
        {
            return new QRCodeLayoutElementImageBuilder(this);
        }
        protected override LayoutElementDataFiller GetLayoutDataFiller()
        {
            return new QRCodeLayoutElementDataFiller(this);
        }

        protected override LayoutElementPrintTextBuilder GetLayoutElmentPrintTextBuilder()
        {
            return new QRCodeLayoutElementPrintTextBuilder(this);
        }
		#endregion
    }
}
