using System.Xml;

namespace UFIDA.U8.DRP.Lib.Base.Common.UXml
{
    /// <summary>Attribute helpers for System.Xml documents.</summary>
    public static class UXml
    {
        /// <summary>The attribute's value, or "" when the node lacks it.</summary>
        public static string GetNodeAttributeValue(XmlNode node, string attributeName)
        {
            XmlAttribute attribute = node == null || node.Attributes == null ? null : node.Attributes[attributeName];
            return attribute == null ? "" : attribute.Value;
        }

        /// <summary>Sets the attribute, adding it to the node when it is missing.</summary>
        public static void SetAttributeValue(XmlDocument document, XmlNode node, string attributeName, string value)
        {
            XmlAttribute attribute = node.Attributes[attributeName];
            if (attribute == null)
            {
                attribute = document.CreateAttribute(attributeName);
                node.Attributes.Append(attribute);
            }
            attribute.Value = value;
        }
    }
}
