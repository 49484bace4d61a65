/*
 * Static helpers that read an attribute with a fallback value and add or replace an attribute on
 * any XmlNode.
 */
using System.Xml;

namespace UFIDA.Retail.Utility
{
    /// <summary>
    /// 读写 XML 节点的属性
    /// </summary>
    public class XmlNodeHelper
    {
        public static string GetAttribute(XmlNode node, string name)
        {
            return GetAttribute(node, name, string.Empty);
        }

        /// <summary>
        /// 属性值；节点为空或没有该属性时返回 defaultValue
        /// </summary>
        public static string GetAttribute(XmlNode node, string name, string defaultValue)
        {
            // Non-element nodes such as text have null Attributes, so they also yield
            // defaultValue.
            XmlAttribute attribute = node == null || node.Attributes == null ? null : node.Attributes[name];
            return attribute == null ? defaultValue : attribute.Value;
        }

        /// <summary>
        /// 设置属性，没有时添加
        /// </summary>
        public static void AddAttribute(XmlNode node, string name, string value)
        {
            XmlAttribute attribute = node.OwnerDocument.CreateAttribute(name);
            attribute.Value = value;
            // SetNamedItem replaces an existing attribute of the same name; the node must belong
            // to a document and carry an attribute collection.
            node.Attributes.SetNamedItem(attribute);
        }
    }
}
