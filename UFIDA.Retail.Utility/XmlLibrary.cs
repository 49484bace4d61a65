/*
 * Reads attributes and child text with fallbacks for missing values, saves documents, and merges a
 * standard XML node with a custom one into a result document. MergeXmlNode copies attributes via
 * MergeXmlNodeAttributes, pairs each standard child element with a custom one through FindMatch
 * and recurses into the pair, then appends unpaired custom children. MultipleRule entries make
 * FindMatch compare a key attribute as well as the name.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace UFIDA.Retail.Utility
{
    /// <summary>
    /// 合并规则：名为 NodeName 的子节点可以出现多次，按属性 KeyAttribute 的值对应
    /// </summary>
    public class MultipleRule
    {
        public MultipleRule(string nodeName, string keyAttribute)
        {
            this.NodeName = nodeName;
            this.KeyAttribute = keyAttribute;
        }

        public string NodeName { get; private set; }

        public string KeyAttribute { get; private set; }
    }

    /// <summary>
    /// XML 节点的读写与合并（模板的标准文件与自定义文件合并时使用）
    /// </summary>
    public static class XmlLibrary
    {
        /// <summary>
        /// 属性值；元素为空或没有该属性时返回空串
        /// </summary>
        public static string GetStringAttribute(this XmlElement element, string name)
        {
            return element == null ? string.Empty : element.GetAttribute(name);
        }

        public static bool GetBooleanAttribute(XmlElement element, string name, bool defaultValue)
        {
            bool value;
            // bool.TryParse accepts "true" or "false" in any letter case; values such as "1" or
            // "yes", and a missing attribute (empty string), give defaultValue.
            return bool.TryParse(GetStringAttribute(element, name), out value) ? value : defaultValue;
        }

        public static int GetIntegerAttribute(XmlElement element, string name, int defaultValue)
        {
            int value;
            // Non-numeric text, an empty value and numbers outside the Int32 range such as
            // "3000000000" all fall back to defaultValue.
            return int.TryParse(GetStringAttribute(element, name), out value) ? value : defaultValue;
        }

        public static void SetAttribute(XmlElement element, string name, string value)
        {
            element.SetAttribute(name, value);
        }

        /// <summary>
        /// 子元素 childName 的文本；节点为空或没有该子元素时返回空串
        /// </summary>
        public static string GetChildNodeValue(XmlNode node, string childName)
        {
            // childName is an XPath expression, so only the first matching node counts, and
            // InnerText includes the text of all its descendants.
            XmlNode child = node == null ? null : node.SelectSingleNode(childName);
            return child == null ? string.Empty : child.InnerText;
        }

        /// <summary>
        /// 保存 XML 文件，目录不存在时先创建
        /// </summary>
        public static void SaveXmlFile(XmlDocument document, string fileName)
        {
            string directory = Path.GetDirectoryName(fileName);
            // A bare file name such as "a.xml" has an empty directory part, so nothing is created
            // and the file is saved relative to the current directory.
            if (!string.IsNullOrEmpty(directory) && !Directory.Exists(directory))
            {
                Directory.CreateDirectory(directory);
            }
            document.Save(fileName);
        }

        /// <summary>
        /// 合并两个节点的属性（自定义节点的属性优先），结果是 result 文档中的新节点，不含子节点。
        /// 只有一方时复制那一方，两方都没有时返回 null
        /// </summary>
        public static XmlNode MergeXmlNodeAttributes(XmlDocument result, XmlNode standardNode, XmlNode customNode)
        {
            if (standardNode == null && customNode == null)
            {
                return null;
            }
            // A shallow import copies the element and its attributes but no children; when only
            // the custom node exists, it is the one copied.
            XmlNode merged = result.ImportNode(standardNode ?? customNode, false);
            if (standardNode != null && customNode != null && customNode.Attributes != null)
            {
                // Custom attributes overwrite standard ones of the same name and add any the
                // standard lacks; the cast requires the merged node to be an element.
                foreach (XmlAttribute attribute in customNode.Attributes)
                {
                    ((XmlElement)merged).SetAttribute(attribute.Name, attribute.Value);
                }
            }
            return merged;
        }

        public static XmlNode MergeXmlNode(XmlDocument result, XmlNode standardNode, XmlNode customNode)
        {
            return MergeXmlNode(result, standardNode, customNode, null);
        }

        /// <summary>
        /// 合并两个节点：属性按 MergeXmlNodeAttributes，同名子元素递归合并，自定义节点独有的子元素追加在后；
        /// 规则中列出的子元素按其键属性对应。没有子元素的节点取自定义节点的文本。结果是 result 文档中的新节点
        /// </summary>
        public static XmlNode MergeXmlNode(XmlDocument result, XmlNode standardNode, XmlNode customNode, List<MultipleRule> rules)
        {
            if (standardNode == null || customNode == null)
            {
                XmlNode single = standardNode ?? customNode;
                return single == null ? null : result.ImportNode(single, true);
            }
            XmlNode merged = MergeXmlNodeAttributes(result, standardNode, customNode);
            // With no child elements on either side, the custom text replaces the standard text,
            // even when the custom text is empty.
            if (!HasChildElements(standardNode) && !HasChildElements(customNode))
            {
                merged.InnerText = customNode.InnerText;
                return merged;
            }
            // Only custom element children are candidates, so custom text, comments and other
            // non-element children are dropped once either side has child elements.
            List<XmlNode> customChildren = new List<XmlNode>();
            foreach (XmlNode child in customNode.ChildNodes)
            {
                if (child is XmlElement)
                {
                    customChildren.Add(child);
                }
            }
            foreach (XmlNode child in standardNode.ChildNodes)
            {
                XmlNode match = child is XmlElement ? FindMatch(customChildren, (XmlElement)child, rules) : null;
                if (match != null)
                {
                    // Removing the match lets each custom child pair at most once: two standard
                    // <Item> elements without a rule pair with the first and second custom <Item>
                    // in turn.
                    customChildren.Remove(match);
                }
                // Standard order is kept; unpaired standard children, including standard text and
                // comments, are deep-copied as they are.
                merged.AppendChild(match == null ? result.ImportNode(child, true) : MergeXmlNode(result, child, match, rules));
            }
            foreach (XmlNode child in customChildren)
            {
                merged.AppendChild(result.ImportNode(child, true));
            }
            return merged;
        }

        private static bool HasChildElements(XmlNode node)
        {
            foreach (XmlNode child in node.ChildNodes)
            {
                if (child is XmlElement)
                {
                    return true;
                }
            }
            return false;
        }

        private static XmlNode FindMatch(List<XmlNode> candidates, XmlElement element, List<MultipleRule> rules)
        {
            string keyAttribute = null;
            if (rules != null)
            {
                MultipleRule rule = rules.Find(r => r.NodeName == element.Name);
                keyAttribute = rule == null ? null : rule.KeyAttribute;
            }
            // With a rule ("Column", "Name"), standard <Column Name="A"/> pairs only with a custom
            // Column whose Name is "A"; without a rule, the first remaining custom child of that
            // name is taken.
            return candidates.Find(c => c.Name == element.Name
                && (keyAttribute == null || ((XmlElement)c).GetAttribute(keyAttribute) == element.GetAttribute(keyAttribute)));
        }
    }
}
