using System;
using System.IO;
using System.Xml;

namespace UFIDA.Retail.PosPrint.Utility
{
    /// <summary>
    /// Reading and writing the attributes of the print templates' XML nodes.
    /// </summary>
    public class XmlHelper
    {
        /// <summary>
        /// Null when the node or the attribute is missing.
        /// </summary>
        public static string GetAttributeValue(XmlNode node, string attributeName)
        {
            if (node == null || node.Attributes == null || node.Attributes[attributeName] == null)
            {
                return null;
            }
            return node.Attributes[attributeName].Value;
        }

        public static string GetAttributeValue(XmlNode node, string attributeName, string defaultValue)
        {
            string value = GetAttributeValue(node, attributeName);
            return value ?? defaultValue;
        }

        /// <summary>
        /// The default when the attribute is missing or not an integer.
        /// </summary>
        public static int GetIntergerAttributeValue(XmlNode node, string attributeName, int defaultValue)
        {
            int value;
            if (int.TryParse(GetAttributeValue(node, attributeName), out value))
            {
                return value;
            }
            return defaultValue;
        }

        public static void AddAttribute(XmlDocument document, XmlNode node, string attributeName, string value)
        {
            XmlAttribute attribute = document.CreateAttribute(attributeName);
            attribute.Value = value;
            node.Attributes.Append(attribute);
        }

        /// <summary>
        /// The XML indented, one element a line.
        /// </summary>
        public static string FormatXmlString(string xml)
        {
            XmlDocument document = new XmlDocument();
            document.XmlResolver = null;
            document.LoadXml(xml);
            StringWriter writer = new StringWriter();
            XmlTextWriter xmlWriter = new XmlTextWriter(writer);
            xmlWriter.Formatting = Formatting.Indented;
            document.WriteTo(xmlWriter);
            xmlWriter.Flush();
            return writer.ToString();
        }
    }
}
