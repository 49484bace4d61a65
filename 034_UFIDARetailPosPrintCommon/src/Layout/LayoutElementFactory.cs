/*
 * Turns one XML layout node into the matching layout element object: the node's name picks the
 * concrete element type, and the new element then reads its own settings from the same node
 * through FromXmlNode.
 */
using System.Xml;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class LayoutElementFactory
    {
        public static LayoutElement GetLayoutElement(XmlNode xnLayoutElement)
        {
            if (xnLayoutElement == null)
            {
                return null;
            }

            string xnName = xnLayoutElement.Name;

            LayoutElement newLayoutElement = null;

            // The match is on the node's exact, case-sensitive Name, so "section" or a prefixed
            // name such as "x:Text" falls to the default branch.
            switch (xnName)
            {
                case "Section":
                    newLayoutElement = new SectionLayoutElement();
                    break;
                case "Line":
                    newLayoutElement = new LineLayoutElement();
                    break;
                case "Row":
                    newLayoutElement = new RowLayoutElement();
                    break;
                case "Text":
                    newLayoutElement = new TextLayoutElement();
                    break;
                case "Image":
                    newLayoutElement = new ImageLayoutElement();
                    break;
                case "BarCode":
                    newLayoutElement = new BarCodeLayoutElement();
                    break;
                case "QRCode":
                    newLayoutElement = new QRCodeLayoutElement();
                    break;
                // Unknown names return null without reading the node, the same result as a null
                // node, so callers must check for null.
                default:
                    return null;
            }
            newLayoutElement.FromXmlNode(xnLayoutElement);

            return newLayoutElement;
        }
    }
}
