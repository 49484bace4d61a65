/*
 * Adds member fields and consumption-list columns to an XML layout document, inserting at most one
 * element per call and reporting whether it did. Each method first looks for an entry with the
 * same key among the target's siblings or children, so running an upgrade step twice leaves the
 * document unchanged. New elements are created from the owner document of the node passed in, so
 * they can be inserted into that same tree.
 */
using System;
using System.Xml;

namespace UFIDA.Retail.UpdateXMLFile
{
    /// <summary>
    /// 会员资料与会员消费列表节点的添加，供各版本的升级步骤调用
    /// </summary>
    internal class UpdateHelper
    {
        /// <summary>
        /// 在会员基本资料区的 afterNode 之后添加一个 Member；已有同名 MappingName 或 afterNode 为空时不添加。
        /// </summary>
        /// <returns>是否添加了节点</returns>
        public static bool CreateVipBaseInofByAfterNode(XmlNode afterNode, string mappingName, string dataType, string format, string width, string caption)
        {
            // The duplicate check covers only the siblings of afterNode (the children of its
            // parent), not the whole document.
            if (afterNode == null || afterNode.ParentNode.SelectSingleNode(string.Format("Member[@MappingName='{0}']", mappingName)) != null)
            {
                return false;
            }
            // The element must come from afterNode's own document, because XmlNode.InsertAfter
            // throws for a node that belongs to another document.
            XmlElement member = afterNode.OwnerDocument.CreateElement("Member");
            member.SetAttribute("MappingName", mappingName);
            member.SetAttribute("Caption", caption);
            member.SetAttribute("DataType", dataType);
            member.SetAttribute("Format", format);
            member.SetAttribute("Width", width);
            // New members are always shown and marked as built in rather than user defined.
            member.SetAttribute("IsDisplay", "1");
            member.SetAttribute("IsUserDefine", "0");
            afterNode.ParentNode.InsertAfter(member, afterNode);
            return true;
        }

        /// <summary>
        /// 在会员消费列表中 refNode 之后添加一列（refNode 为空时加在最后），Order 取现有最大值加一；已有同名列时不添加。
        /// </summary>
        /// <returns>是否添加了列</returns>
        public static bool CreateVipConsumerList(XmlNode listNode, string name, string width, string format, string align, string conditions,
            string isDisplay, string isConfig, string caption, string dataType, XmlNode refNode)
        {
            if (listNode == null || listNode.SelectSingleNode(string.Format("Column[@Name='{0}']", name)) != null)
            {
                return false;
            }
            // Order starts at 0, so a list with no usable Order gives the new column Order 1; for
            // example, existing orders 3, 7 and "x" give 7, and the new column gets 8.
            int order = 0;
            foreach (XmlNode node in listNode.SelectNodes("Column[@Order]"))
            {
                int value;
                // Order values that do not parse as integers are skipped rather than raising an
                // error.
                if (int.TryParse(node.Attributes["Order"].Value, out value) && value > order)
                {
                    order = value;
                }
            }
            XmlElement column = listNode.OwnerDocument.CreateElement("Column");
            column.SetAttribute("Name", name);
            // MappingName is set to the same value as Name.
            column.SetAttribute("MappingName", name);
            column.SetAttribute("Caption", caption);
            column.SetAttribute("DataType", dataType);
            column.SetAttribute("Width", width);
            column.SetAttribute("Format", format);
            column.SetAttribute("Align", align);
            column.SetAttribute("Conditions", conditions);
            column.SetAttribute("IsDisplay", isDisplay);
            column.SetAttribute("IsConfig", isConfig);
            column.SetAttribute("Order", (order + 1).ToString());
            // refNode is used only when it is a direct child of listNode; otherwise, including
            // null, the column goes after the last child. If listNode has no children, LastChild
            // is null and InsertAfter puts the column first.
            listNode.InsertAfter(column, refNode != null && refNode.ParentNode == listNode ? refNode : listNode.LastChild);
            return true;
        }
    }
}
