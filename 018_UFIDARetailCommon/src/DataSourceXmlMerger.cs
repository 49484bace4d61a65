/*
 * Combines a standard and a custom data-source XML document into the Result document supplied
 * through XmlMergerBase, one top-level section at a time. Merge runs the section steps in a fixed
 * order. Each step appends its output under Result.DocumentElement, so the result's children come
 * out in that order and the root element must exist before the first append. ReceiptNo and
 * SerialNo go through XmlLibrary.MergeXmlNode, Head columns and Detail rows are matched by their
 * NodeName attribute, and the BeforeSave and AfterSave sections are concatenated.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Common
{

    public class DataSourceXmlMerger : XmlMergerBase
    {
        public DataSourceXmlMerger(XmlDocument xdStandard, XmlDocument xdCustom)
            : base(xdStandard, xdCustom)
        { }

        /// <summary>
        /// Reordering these calls reorders the sections in the output, because each step appends to
        /// the end of the root element.
        /// </summary>
        public override void Merge()
        {
            //合并Root节点属性
            MergeRootNode();
            //合并票据编号节点
            MergeReceiptNoNode();
            //合并流水号节点
            MergeSerialNoNode();
            //合并表头节点数据
            MergeHeadNode();
            //合并表身节点数据
            MergeDetailNode();
            //合并保存前事件
            MergeBeforeSaveNode();
            //合并保存后事件
            MergeAfterSaveNode();
        }

        private void MergeReceiptNoNode()
        {
            XmlNode xnStandard = this.StandardXml.SelectSingleNode("/Data/ReceiptNo");
            XmlNode xnCustom = this.CustomXml.SelectSingleNode("/Data/ReceiptNo");
            // Either lookup can be null when that document has no ReceiptNo, and the section is
            // appended only if the merge returns a node.
            XmlNode newDataReceiptNoNode = XmlLibrary.MergeXmlNode(Result, xnStandard, xnCustom);
            if (newDataReceiptNoNode != null)
            {
                Result.DocumentElement.AppendChild(newDataReceiptNoNode);
            }
        }

        private void MergeSerialNoNode()
        {
            XmlNode xnStandard = this.StandardXml.SelectSingleNode("/Data/SerialNo");
            XmlNode xnCustom = this.CustomXml.SelectSingleNode("/Data/SerialNo");
            // Same pattern as the receipt number step: the section is appended only when the merge
            // yields a node.
            XmlNode newDataSerialNoNode = XmlLibrary.MergeXmlNode(Result, xnStandard, xnCustom);
            if (newDataSerialNoNode != null)
            {
                Result.DocumentElement.AppendChild(newDataSerialNoNode);
            }
        }

        private void MergeHeadNode()
        {
            // The first dictionary ends up holding every column to emit, keyed by NodeName. The
            // second holds only custom columns whose name the first already has, and these are
            // merged rather than added.
            Dictionary<string, XmlNode> dictStandardHeadColNodes = new Dictionary<string, XmlNode>();
            Dictionary<string, XmlNode> dicCustomHeadColNodes = new Dictionary<string, XmlNode>();

            XmlNodeList xnlStandardHeadCols = this.StandardXml.SelectNodes("/Data/Head/Col");
            foreach (XmlNode xnStandardHeadCols in xnlStandardHeadCols)
            {
                string fieldName = XmlLibrary.GetStringAttribute((XmlElement)xnStandardHeadCols, "NodeName");
                // Only the first standard column with a given NodeName is kept, and later
                // duplicates in the standard document are dropped.
                if (!dictStandardHeadColNodes.ContainsKey(fieldName))
                {
                    dictStandardHeadColNodes.Add(fieldName, xnStandardHeadCols);
                }
            }

            foreach (XmlNode xnCustomHeadCol in this.CustomXml.SelectNodes("/Data/Head/Col"))
            {
                string fieldName = XmlLibrary.GetStringAttribute((XmlElement)xnCustomHeadCol, "NodeName");
                //如果自定义方案中存在标准方案没有的信息项(字段)
                if (!dictStandardHeadColNodes.ContainsKey(fieldName))
                {
                    dictStandardHeadColNodes.Add(fieldName, xnCustomHeadCol);
                }
                else if (!dicCustomHeadColNodes.ContainsKey(fieldName))
                {
                    dicCustomHeadColNodes.Add(fieldName, xnCustomHeadCol);
                }
            }

            foreach (string fieldName in dicCustomHeadColNodes.Keys)
            {
                // Replaces the entry under the same key with the node merged against Result, so
                // the column keeps its key in the first dictionary.
                dictStandardHeadColNodes[fieldName] = XmlLibrary.MergeXmlNode(Result, dictStandardHeadColNodes[fieldName], dicCustomHeadColNodes[fieldName]);
            }

            // Head is created and appended even when neither document has columns, which gives an
            // empty element. ImportNode deep-copies each column into Result, because nodes owned
            // by the source documents cannot be appended to it directly.
            XmlNode xnHead = Result.CreateNode(XmlNodeType.Element, "Head", null);
            foreach (XmlNode xnHeadCol in dictStandardHeadColNodes.Values)
            {
                xnHead.AppendChild(Result.ImportNode(xnHeadCol, true));
            }
            Result.DocumentElement.AppendChild(xnHead);
        }

        private void MergeDetailNode()
        {
            Dictionary<string, XmlNode> dictStandardDetailRowNodes = new Dictionary<string, XmlNode>();
            Dictionary<string, XmlNode> dictCustomDetailRowNodes = new Dictionary<string, XmlNode>();

            // Same keyed merge as the head columns, applied to Detail rows. The output element is
            // named Detail, although the local variables reuse the head names.
            XmlNodeList xnlStandardDetailRow = this.StandardXml.SelectNodes("/Data/Detail/Row");
            foreach (XmlNode xnStandardDetailRow in xnlStandardDetailRow)
            {
                string fieldName = XmlLibrary.GetStringAttribute((XmlElement)xnStandardDetailRow, "NodeName");
                if (!dictStandardDetailRowNodes.ContainsKey(fieldName))
                {
                    dictStandardDetailRowNodes.Add(fieldName, xnStandardDetailRow);
                }
            }

            foreach (XmlNode xnCustomDetailRow in this.CustomXml.SelectNodes("/Data/Detail/Row"))
            {
                string fieldName = XmlLibrary.GetStringAttribute((XmlElement)xnCustomDetailRow, "NodeName");
                //如果自定义方案中存在标准方案没有的信息项(字段)
                if (!dictStandardDetailRowNodes.ContainsKey(fieldName))
                {
                    dictStandardDetailRowNodes.Add(fieldName, xnCustomDetailRow);
                }
                else if (!dictCustomDetailRowNodes.ContainsKey(fieldName))
                {
                    dictCustomDetailRowNodes.Add(fieldName, xnCustomDetailRow);
                }
            }
            foreach (string fieldName in dictCustomDetailRowNodes.Keys)
            {
                dictStandardDetailRowNodes[fieldName] = XmlLibrary.MergeXmlNode(Result, dictStandardDetailRowNodes[fieldName], dictCustomDetailRowNodes[fieldName]);
            }

            XmlNode xnHead = Result.CreateNode(XmlNodeType.Element, "Detail", null);
            foreach (XmlNode xnHeadCol in dictStandardDetailRowNodes.Values)
            {
                xnHead.AppendChild(Result.ImportNode(xnHeadCol, true));
            }
            Result.DocumentElement.AppendChild(xnHead);
        }

        private void MergeBeforeSaveNode()
        {
            XmlNode xnStandardBeforeSave = this.StandardXml.SelectSingleNode("/Data/BeforeSave");
            XmlNode xnCustomBeforeSave = this.CustomXml.SelectSingleNode("/Data/BeforeSave");

            // If only one document has BeforeSave, that section is copied whole. If neither has
            // one, nothing is appended.
            if (xnStandardBeforeSave == null || xnCustomBeforeSave == null)
            {
                XmlNode xnNotNull = xnStandardBeforeSave == null ? xnCustomBeforeSave : xnStandardBeforeSave;
                if (xnNotNull != null)
                {
                    Result.DocumentElement.AppendChild(Result.ImportNode(xnNotNull, true));
                }
                return;
            }

            // With both present, the standard section is deep-copied and every custom child node
            // (elements, text or comments alike) is appended after the standard children. Nothing
            // is deduplicated, and the custom section's own attributes are not carried over.
            XmlNode xnCurrentBeforeSave = Result.ImportNode(xnStandardBeforeSave, true);
            foreach (XmlNode xnSubNode in xnCustomBeforeSave.ChildNodes)
            {
                xnCurrentBeforeSave.AppendChild(Result.ImportNode(xnSubNode, true));
            }
            Result.DocumentElement.AppendChild(xnCurrentBeforeSave);
        }

        private void MergeAfterSaveNode()
        {
            XmlNode xnStandardAfterSave = this.StandardXml.SelectSingleNode("/Data/AfterSave");
            XmlNode xnCustomAfterSave = this.CustomXml.SelectSingleNode("/Data/AfterSave");

            // Handles AfterSave exactly as BeforeSave: the lone side is copied, or the standard
            // children are followed by all custom children.
            if (xnStandardAfterSave == null || xnCustomAfterSave == null)
            {
                XmlNode xnNotNull = xnStandardAfterSave == null ? xnCustomAfterSave : xnStandardAfterSave;
                if (xnNotNull != null)
                {
                    Result.DocumentElement.AppendChild(Result.ImportNode(xnNotNull, true));
                }
                return;
            }

            XmlNode xnCurrentAfterSave = Result.ImportNode(xnStandardAfterSave, true);
            foreach (XmlNode xnSubNode in xnCustomAfterSave.ChildNodes)
            {
                xnCurrentAfterSave.AppendChild(Result.ImportNode(xnSubNode, true));
            }
            Result.DocumentElement.AppendChild(xnCurrentAfterSave);
        }
    }
}
