/*
 * Merges a standard and a custom XML document by passing both root elements to
 * XmlLibrary.MergeXmlNode and placing the merged node as the root of Result.
 */
using System.Xml;
using UFIDA.Retail.Utility;
namespace UFIDA.Retail.Common
{
    public class RetailReceiptInfoXmlMerger : XmlMergerBase
    {
        public RetailReceiptInfoXmlMerger(XmlDocument xdStandard, XmlDocument xdCustom)
            : base(xdStandard, xdCustom)
        {

        }

        public override void Merge()
        {
            XmlNode xmlNodeStandard = this.StandardXml.DocumentElement;
            XmlNode xmlNodeCustom = this.CustomXml.DocumentElement;

            XmlNode xmlNodeResult = XmlLibrary.MergeXmlNode(Result,xmlNodeStandard, xmlNodeCustom);
            if (xmlNodeResult != null)
            {
                // ImportNode deep-copies the merged node so that Result owns it; a null merge adds
                // nothing.
                this.Result.AppendChild(this.Result.ImportNode(xmlNodeResult, true));
            }
        }
    }
}
