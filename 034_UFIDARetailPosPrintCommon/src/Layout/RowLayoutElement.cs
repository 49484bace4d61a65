/*
 * Models a template row that holds child layout elements and saves and loads them as nested XML.
 * ToXmlNode nests each child's node under the row's node in child order. FromXmlNode rebuilds the
 * children from the XML child nodes through the element factory and links each one back to the row
 * as its parent.
 */
using System.Collections.Generic;
using System.Xml;
using System.Drawing.Design;
using System.ComponentModel.Design;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class RowLayoutElement : LayoutElement
    {
        public RowLayoutElement() : base()
      	{
            // The children list starts empty, so loading and adding can append to it directly.
            Children = new List<ILayoutElement>();
      	}

        public override XmlNode ToXmlNode(XmlDocument xdTemplate)
        {
            XmlNode xnLayoutElement = base.ToXmlNode(xdTemplate);
            // Each child must be a LayoutElement, because the foreach casts every entry to that
            // type.
            foreach (LayoutElement child in Children)
            {
                XmlNode xnChild = child.ToXmlNode(xdTemplate);
                xnLayoutElement.AppendChild(xnChild);
            }
            return xnLayoutElement;
        }

        public override void FromXmlNode(XmlNode xnLayoutElement)
        {
            base.FromXmlNode(xnLayoutElement);
            // Children are appended without clearing the list, so loading into a row that already
            // has children keeps the old ones. Every child node of the XML element, of any node
            // type, is passed to the factory.
            foreach (XmlNode xnChild in xnLayoutElement)
            {
                LayoutElement child = LayoutElementFactory.GetLayoutElement(xnChild);
                child.Parent = this;
                this.Children.Add(child);
            }
        }

        protected override LayoutElementImageBuilder GetLayoutImageBuilder()
        {
            return new RowLayoutElementImageBuilder(this);
        }

        protected override LayoutElementDataFiller GetLayoutDataFiller()
        {
            return new RowLayoutElementDataFiller(this);
        }

        protected override LayoutElementPrintTextBuilder GetLayoutElmentPrintTextBuilder()
        {
            return new RowLayoutElementPrintTextBuilder(this);
        }

        /// <summary>
        /// Only direct children are checked. The result is true when any child is an image, barcode
        /// or QR code element, and false for an empty row.
        /// </summary>
        internal bool HasImageLayoutElement()
        {
            foreach (LayoutElement child in this.Children)
            {
                if (child is ImageLayoutElement)
                {
                    return true;
                }
                if (child is BarCodeLayoutElement)
                {
                    return true;
                }
                if (child is QRCodeLayoutElement)
                {
                    return true;
                }
            }

            return false;
        }
    }
}
