/*
 * Classifies template XML files by path and loads them, adding a Configuration/Type marker and,
 * for custom files, rewriting older layouts in memory. GetTemplateType maps a custom path back to
 * its standard path, then uses the last directory segment and the file-name prefix to pick an
 * XmlType. LoadXmlFromFile takes that type and chooses the conversion. For Receipt and Archives
 * custom files, event handler bodies stored as escaped text under ToolBar, MainControl, DataGrid,
 * DetailControl and the form nodes are unescaped and gathered into one Events element. For
 * RetailReceiptInfo custom files, generic Item elements are renamed after their Name attribute.
 */
using System;
using System.Linq;
using System.Xml;
using System.IO;

using System.Windows.Forms;
using System.Xml.Linq;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Common
{
    #region Xml merggin helper
    public static class XmlMerggingHelper
    {
        /// <summary>
        /// Only the final extension is removed, so "A.custom.xml" gives "A.custom".
        /// </summary>
        public static string GetXMLTemplateNameWithoutExtension(string filePath)
        {
            return Path.GetFileNameWithoutExtension(filePath);
        }

        /// <summary>
        /// A custom path is cut at the last "/ReDevelopment/" (forward slashes), and the last
        /// segment of that prefix gets "\ReDevelopment" appended:
        /// "T/Receipt/ReDevelopment/A.custom.xml" gives "Receipt\ReDevelopment". If that marker is
        /// absent, LastIndexOf returns -1 and Substring throws. Other paths give their parent
        /// folder's name, so "C:\T\Receipt\A.xml" gives "Receipt". GetFileNameWithoutExtension also
        /// strips any dotted suffix from that folder name.
        /// </summary>
        public static string GetXMLTemplateDirectory(string filePath)
        {
            if (filePath.EndsWith(".custom.xml", StringComparison.OrdinalIgnoreCase))
            {
                return Path.GetFileNameWithoutExtension(filePath.Substring(0,filePath.LastIndexOf("/ReDevelopment/"))) + "\\ReDevelopment";
            }
            return Path.GetFileNameWithoutExtension(Path.GetDirectoryName(filePath));
        }

        /// <summary>
        /// Classification runs on the standard path, so a custom file under ReDevelopment is typed
        /// by the folder above it. The last folder picks DataSource, Refer or Receipt. Inside
        /// Receipt, the file-name prefix refines the type. Any other folder, or a Receipt file with
        /// none of the listed prefixes, yields XmlType.None.
        /// </summary>
        public static XmlType GetTemplateType(string filePath)
        {
            string standardFilePath=GetStandardFilePath(filePath);
            string fileName = Path.GetFileNameWithoutExtension(standardFilePath);
            string directoryName = GetFileDirectoryName(standardFilePath);
            // Folder names are compared case-sensitively, while the prefix checks below ignore
            // case.
            if (directoryName == "DataSource")
            {
                return XmlType.DataSource;
            }
            else if (directoryName == "Refer")
            {
                return XmlType.Refer;
            }
            else if (directoryName == "Receipt")
            {
                //单据类型
                if (fileName.StartsWith("单据_", StringComparison.OrdinalIgnoreCase) || fileName.StartsWith("列表_", StringComparison.OrdinalIgnoreCase))
                {
                    // These exact names also carry the prefix just tested, so they must be matched
                    // before falling back to XmlType.Receipt.
                    if (fileName == "单据_零售单消息提示")
                    {
                        return XmlType.RetailReceiptInfo;
                    }
                    else if (fileName == "单据_零售单模板" || fileName == "单据_零售单")
                    {
                        return XmlType.RetailReceipt;
                    }
                    return XmlType.Receipt;
                }
                else if (fileName.StartsWith("档案_", StringComparison.OrdinalIgnoreCase))
                {
                    return XmlType.Archives;
                }
                else if (fileName.StartsWith("报表_", StringComparison.OrdinalIgnoreCase))
                {
                    return XmlType.Report;
                }
            }
            return XmlType.None;
        }
        //return the base directory name
        private static string GetFileDirectoryName(string path)
        {
            // The directory path is split only on Path.DirectorySeparatorChar, and the segments
            // are scanned from the end so that empty segments from doubled or trailing separators
            // are skipped. "C:\T\Receipt\A.xml" gives "Receipt". Null or empty input, or a
            // directory with no non-empty segment, returns null.
            if (string.IsNullOrEmpty(path))
            {
                return null;
            }
            string directoryPath = Path.GetDirectoryName(path);
            foreach (var item in Enumerable.Reverse(directoryPath.Split(Path.DirectorySeparatorChar)))
            {
                if (!String.IsNullOrEmpty(item))
                {
                    return item;
                }
            }
            return null;
        }

        public static XmlDocument LoadXmlFromFile(string path, XmlType templateType)
        {
            // A missing file returns null instead of throwing, while XmlDocument.Load still throws
            // on malformed XML.
            if (!File.Exists(path))
            {
                return null;
            }
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.Load(path);
            // With XmlType.None the document comes back exactly as loaded, with no marker or
            // conversion.
            if (templateType == XmlType.None)
            {
                return xmlDoc;
            }
            // Makes sure the root has a Configuration child with a Type attribute. An existing
            // non-empty Type is kept, so a marker already in the file wins over the type derived
            // from the path.
            XmlElement configNode = xmlDoc.DocumentElement["Configuration"];
            if (configNode == null)
            {
                configNode = xmlDoc.CreateElement("Configuration");
                XmlAttribute typeAttribute = xmlDoc.CreateAttribute("Type");
                typeAttribute.Value = templateType.ToString();
                configNode.Attributes.Append(typeAttribute);
                xmlDoc.DocumentElement.AppendChild(configNode);
            }
            else if (!configNode.HasAttribute("Type") || string.IsNullOrEmpty(configNode.Attributes["Type"].Value))
            {
                configNode.SetAttribute("Type", templateType.ToString());
            }
            // Only custom files are converted. RetailReceipt and every other type get just the
            // Type marker.
            if (path.EndsWith(".custom.xml", StringComparison.OrdinalIgnoreCase))
            {
                if (templateType == XmlType.Receipt || templateType == XmlType.Archives)
                {
                    //should convert the old xml version to the new xml version
                    ExtractEventsNode(xmlDoc);
                }
                if (templateType == XmlType.RetailReceiptInfo)
                {
                    ConvertTemplateInfoFormat(xmlDoc);
                }
            }
            return xmlDoc;
        }

        /// <summary>
        /// Each Item element anywhere in the document that has a non-empty Name attribute becomes
        /// an element named by that value, carrying its other attributes: &lt;Item Name="Tip"
        /// Text="x"/&gt; becomes &lt;Tip Text="x"/&gt;. Only attributes are copied. The new element
        /// is appended at the end of the parent, so it moves after its former siblings. Items
        /// without a Name stay unchanged.
        /// </summary>
        private static void ConvertTemplateInfoFormat(XmlDocument xd)
        {
            XmlElement newItem = null;
            XmlAttribute attribute = null;
            foreach (XmlElement item in xd.SelectNodes("//Item"))//control node
            {
                string name = item.GetStringAttribute("Name");
                if (!string.IsNullOrEmpty(name))
                {
                    newItem = xd.CreateElement(name);
                    foreach (XmlAttribute node in item.Attributes)
                    {
                        if (node.Name != "Name")
                        {
                            attribute = xd.CreateAttribute(node.Name);
                            attribute.Value = node.Value;
                            newItem.Attributes.Append(attribute);
                        }
                    }
                    // The append must come before the removal, because item.ParentNode is null
                    // once the item has been removed.
                    item.ParentNode.AppendChild(newItem);
                    item.ParentNode.RemoveChild(item);
                }
            }
        }

        /// <summary>
        /// Unescapes only the &lt; and &gt; entities, so that markup stored as text parses as
        /// elements when assigned to InnerXml: "&amp;lt;Code/&amp;gt;" becomes "&lt;Code/&gt;".
        /// Other entities such as &amp;amp; are left as they are.
        /// </summary>
        public static string ConvertInnerXmlToXmlElement(string innerXML)
        {
            //do the *lt;  and *gt;
            return innerXML.Replace("&lt;", "<").Replace("&gt;", ">");
        }
        /// <summary>
        /// Builds an Events element with frmMain, frmDetail, MainControl and DetailControl children
        /// in that order. Each child is added only if it received content, and Events itself is
        /// appended to the root only when it is non-empty. MainControl collects toolbar handlers,
        /// then main-control handlers, then data-grid handlers, and its ControlName entries keep
        /// that order.
        /// </summary>
        private static void ExtractEventsNode(XmlDocument xd)
        {
            XmlNode configNode = xd.CreateElement("Events");
            XmlNode mainControlEventNode = xd.CreateElement("MainControl");
            XmlNode detailControlEventNode = xd.CreateElement("DetailControl");
            XmlNode detailFormEventNode = xd.CreateElement("frmDetail");
            XmlNode mainFormEventNode = xd.CreateElement("frmMain");

            if (configNode != null)
            {
                // All paths are absolute under /Data. When the root has another name or a section
                // is missing, SelectSingleNode returns null and that helper does nothing.
                ReconstructToolBars(xd.SelectSingleNode("/Data/ToolBar"), mainControlEventNode);
                ReconstructMainControls(xd.SelectSingleNode("/Data/MainControl"), mainControlEventNode);
                ReconstructDataGrid(xd.SelectSingleNode("/Data/DataGrid"), mainControlEventNode);
                ReconstructDetailControls(xd.SelectSingleNode("/Data/DetailControl"), detailControlEventNode);
                ReconstructFormEvent(xd.SelectSingleNode("/Data/frmMain"), mainFormEventNode);
                ReconstructFormEvent(xd.SelectSingleNode("/Data/frmDetail"), detailFormEventNode);
            }
            if (mainFormEventNode.ChildNodes.Count > 0)
            {
                configNode.AppendChild(mainFormEventNode);
            }
            if (detailFormEventNode.ChildNodes.Count > 0)
            {
                configNode.AppendChild(detailFormEventNode);
            }
            if (mainControlEventNode.ChildNodes.Count > 0)
            {
                configNode.AppendChild(mainControlEventNode);
            }
            if (detailControlEventNode.ChildNodes.Count > 0)
            {
                configNode.AppendChild(detailControlEventNode);
            }
            if (configNode.ChildNodes.Count > 0)
            {
                xd.DocumentElement.AppendChild(configNode);
            }
        }

        /// <summary>
        /// Replaces the new form node's content with the unescaped inner XML of the old form
        /// section. Unlike the control helpers, it leaves the source section unchanged. The
        /// InnerXml setter throws if the unescaped text is not well-formed.
        /// </summary>
        private static void ReconstructFormEvent(XmlNode xmlNode, XmlNode frmEventNode)
        {
            if (xmlNode != null)
            {
                frmEventNode.InnerXml = ConvertInnerXmlToXmlElement(xmlNode.InnerXml);
            }
        }
        /// <summary>
        /// Each Control that has a Name value and at least one Event/Name entry gets a
        /// &lt;ControlName Value=name&gt;. It holds one element per entry whose Value attribute and
        /// content are both non-empty, named after Value and filled with the unescaped content. For
        /// example, btnSave with &lt;Name Value="Click"&gt;&amp;lt;Code/&amp;gt;&lt;/Name&gt;
        /// yields &lt;ControlName
        /// Value="btnSave"&gt;&lt;Click&gt;&lt;Code/&gt;&lt;/Click&gt;&lt;/ControlName&gt;.
        /// </summary>
        private static void ReconstructToolBars(XmlNode toolBarNode, XmlNode mainControlEventNode)
        {
            if (toolBarNode == null)
            {
                return;
            }
            string controlName = null;
            XmlElement controlNode = null;
            XmlDocument xd = toolBarNode.OwnerDocument;

            XmlNodeList controlList;
            string eventName;
            XmlElement eventNode;
            foreach (XmlElement item in toolBarNode.SelectNodes("Control"))//control node
            {
                controlName = XmlLibrary.GetChildNodeValue(item, "Name");
                controlList = item.SelectNodes("Event/Name");
                if (controlList.Count > 0 && !string.IsNullOrEmpty(controlName))
                {
                    controlNode = xd.CreateElement("ControlName");
                    XmlLibrary.SetAttribute(controlNode, "Value", controlName);
                    eventName = null;
                    eventNode = null;
                    foreach (XmlElement controlEventItem in item.SelectNodes("Event/Name"))
                    {
                        eventName = controlEventItem.GetStringAttribute("Value");
                        // Entries with an empty Value or an empty body are skipped and left in the
                        // source untouched.
                        if (!string.IsNullOrEmpty(eventName) && controlEventItem.InnerXml!=string.Empty)
                        {
                            //do not  clone the old value , for bug 28266
                            eventNode = xd.CreateElement(eventName);
                            eventNode.InnerXml = ConvertInnerXmlToXmlElement(controlEventItem.InnerXml);
                            // Clearing the source turns this into a move, so the handler body
                            // remains only under Events.
                            controlEventItem.InnerXml = string.Empty;
                            controlNode.AppendChild(eventNode);
                        }
                    }
                    // A ControlName left with no qualifying events is discarded rather than added
                    // empty.
                    if (controlNode.ChildNodes.Count > 0)
                    {
                        mainControlEventNode.AppendChild(controlNode);
                    }
                }
            }
        }
        /// <summary>
        /// Applies the same conversion as ReconstructToolBars to the Control children of
        /// MainControl. Its entries land in the shared MainControl event node after the toolbar
        /// entries.
        /// </summary>
        private static void ReconstructMainControls(XmlNode mainControlNode, XmlNode mainControlEventNode)
        {
            if (mainControlNode == null)
            {
                return;
            }
            XmlDocument xd = mainControlNode.OwnerDocument;
            string controlName = null;
            XmlElement controlNode = null;
            XmlNodeList controlList;
            string eventName;
            XmlElement eventNode;
            foreach (XmlElement item in mainControlNode.SelectNodes("Control"))//control node
            {
                controlName = XmlLibrary.GetChildNodeValue(item, "Name");
                controlList = item.SelectNodes("Event/Name");
                if (controlList.Count > 0 && !string.IsNullOrEmpty(controlName))
                {
                    controlNode = xd.CreateElement("ControlName");
                    XmlLibrary.SetAttribute(controlNode, "Value", controlName);
                    eventName = null;
                    eventNode = null;
                    foreach (XmlElement controlEventItem in item.SelectNodes("Event/Name"))
                    {
                        eventName = controlEventItem.GetStringAttribute("Value");
                        if (!string.IsNullOrEmpty(eventName) && controlEventItem.InnerXml != string.Empty)
                        {
                            //do not  clone the old value , for bug 28266
                            eventNode = xd.CreateElement(eventName);
                            eventNode.InnerXml = ConvertInnerXmlToXmlElement(controlEventItem.InnerXml);
                            controlEventItem.InnerXml = string.Empty;
                            controlNode.AppendChild(eventNode);
                        }
                    }
                    if (controlNode.ChildNodes.Count > 0)
                    {
                        mainControlEventNode.AppendChild(controlNode);
                    }
                }
            }
        }
        /// <summary>
        /// The grid is treated as a single control: its Name attribute names the one ControlName,
        /// and its handlers are Event/Event children rather than Event/Name. With no name or no
        /// handlers, nothing is added. For example, Name="dgv" with &lt;Event
        /// Value="CellClick"&gt;&amp;lt;Code/&amp;gt;&lt;/Event&gt; gives &lt;ControlName
        /// Value="dgv"&gt;&lt;CellClick&gt;&lt;Code/&gt;&lt;/CellClick&gt;&lt;/ControlName&gt;.
        /// </summary>
        private static void ReconstructDataGrid(XmlNode gridNode, XmlNode mainControlEventNode)
        {
            if (gridNode == null)
            {
                return;
            }
            string gridName = ((XmlElement)gridNode).GetStringAttribute("Name");
            XmlDocument xd = gridNode.OwnerDocument;
            XmlNodeList controlList = gridNode.SelectNodes("Event/Event");
            if (string.IsNullOrEmpty(gridName) || controlList.Count <= 0)
            {
                return;
            }
            XmlElement controlNode = xd.CreateElement("ControlName");
            XmlLibrary.SetAttribute(controlNode, "Value", gridName);
            XmlElement eventNode = null;
            string eventName;
            foreach (XmlElement gridEventItem in controlList)
            {
                eventName = gridEventItem.GetStringAttribute("Value");
                if (!string.IsNullOrEmpty(eventName) && gridEventItem.InnerXml != string.Empty)
                {
                    //do not  clone the old value , for bug 28266
                    eventNode = xd.CreateElement(eventName);
                    eventNode.InnerXml = ConvertInnerXmlToXmlElement(gridEventItem.InnerXml);
                    // Like the control handlers, the grid handler body is moved rather than
                    // copied.
                    gridEventItem.InnerXml = string.Empty;
                    controlNode.AppendChild(eventNode);
                }
            }
            if (controlNode.ChildNodes.Count > 0)
            {
                mainControlEventNode.AppendChild(controlNode);
            }
        }

        /// <summary>
        /// Maps a custom file to its standard counterpart by dropping the last "\ReDevelopment"
        /// directory segment; non-custom paths return unchanged. Only the final extension is
        /// stripped before ".xml" is added, so "C:\T\Receipt\ReDevelopment\A.custom.xml" becomes
        /// "C:\T\Receipt\A.custom.xml". A custom path whose directory lacks "\ReDevelopment" makes
        /// LastIndexOf return -1, and Substring then throws.
        /// </summary>
        private static string GetStandardFilePath(string customFilePath)
        {
            if (!customFilePath.EndsWith(".custom.xml", StringComparison.OrdinalIgnoreCase))
            {
                return customFilePath;
            }
            string name = Path.GetFileNameWithoutExtension(customFilePath);
            string directoryName = Path.GetDirectoryName(customFilePath);
            return Path.Combine(directoryName.Substring(0,directoryName.LastIndexOf("\\ReDevelopment")), name+".xml");
        }

        /// <summary>
        /// Applies the same conversion as ReconstructMainControls, but the ControlName entries go
        /// into the DetailControl event node instead.
        /// </summary>
        private static void ReconstructDetailControls(XmlNode detailControlNode, XmlNode detailControlEventNode)
        {
            if (detailControlNode == null)
            {
                return;
            }
            XmlDocument xd = detailControlNode.OwnerDocument;
            string controlName = null;
            XmlElement controlNode = null;
            XmlNodeList controlList;
            string eventName;
            XmlElement eventNode;
            foreach (XmlElement item in detailControlNode.SelectNodes("Control"))//control node
            {
                controlName = XmlLibrary.GetChildNodeValue(item, "Name");
                controlList = item.SelectNodes("Event/Name");
                if (controlList.Count > 0 && !string.IsNullOrEmpty(controlName))
                {
                    controlNode = xd.CreateElement("ControlName");
                    XmlLibrary.SetAttribute(controlNode, "Value", controlName);
                    eventName = null;
                    eventNode = null;
                    foreach (XmlElement controlEventItem in item.SelectNodes("Event/Name"))
                    {
                        eventName = controlEventItem.GetStringAttribute("Value");
                        if (!string.IsNullOrEmpty(eventName) && controlEventItem.InnerXml != string.Empty)
                        {
                            eventNode = xd.CreateElement(eventName);
                            eventNode.InnerXml = ConvertInnerXmlToXmlElement(controlEventItem.InnerXml);
                            controlEventItem.InnerXml = string.Empty;
                            controlNode.AppendChild(eventNode);
                        }
                    }
                    if (controlNode.ChildNodes.Count > 0)
                    {
                        detailControlEventNode.AppendChild(controlNode);
                    }
                }
            }
        }
    }
    #endregion
}
