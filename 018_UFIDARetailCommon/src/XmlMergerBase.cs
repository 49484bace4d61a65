/*
 * Merges a standard XML document and a custom XML document into a new document held in Result.
 * Subclasses drive the work through Merge. Merge must first give Result a root element, for
 * example through MergeRootNode, because the other helpers append to Result.DocumentElement. Most
 * helpers share one pattern. They index the standard elements by a key (the Name child, the
 * MappingName attribute or the Value attribute). They then add custom elements whose key is new,
 * and set aside the first custom element whose key is already indexed. Each set-aside element is
 * merged with the indexed one through XmlLibrary.MergeXmlNode or MergeEventContent. Finally every
 * indexed element is deep-imported into Result, because nodes owned by StandardXml or CustomXml
 * cannot be appended to Result directly.
 */
using System.Collections.Generic;
using System.Xml;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Common
{
    /// <summary>
    /// Xml 合并抽象类
    /// </summary>
    public abstract class XmlMergerBase
    {
        /// <summary>
        /// 标准 Xml 文档
        /// </summary>
        private XmlDocument _StandardXml;
        /// <summary>
        /// 标准 Xml 文档
        /// </summary>
        public XmlDocument StandardXml
        {
            get { return _StandardXml; }
            set { _StandardXml = value; }
        }

        /// <summary>
        /// 自定义 Xml 文档
        /// </summary>
        private XmlDocument _CustomXml;
        /// <summary>
        /// 自定义 Xml 文档
        /// </summary>
        public XmlDocument CustomXml
        {
            get { return _CustomXml; }
            set { _CustomXml = value; }
        }

        /// <summary>
        /// 合并后的 Xml 文档
        /// </summary>
        private XmlDocument _Result = new XmlDocument();
        /// <summary>
        /// 合并后的 Xml 文档
        /// </summary>
        public XmlDocument Result
        {
            get { return _Result; }
            set { _Result = value; }
        }

        /// <summary>
        /// 构造器
        /// </summary>
        /// <param name="xdStandard">标准 Xml 文档</param>
        /// <param name="xdCustom">自定义 Xml 文档</param>
        public XmlMergerBase(XmlDocument xdStandard, XmlDocument xdCustom)
        {
            this.StandardXml = xdStandard;
            this.CustomXml = xdCustom;
        }

        /// <summary>
        /// Implementations decide which sections are merged and in what order. MergeRootNode has to
        /// run before any helper that appends to Result.DocumentElement, or that append
        /// dereferences null.
        /// </summary>
        public abstract void Merge();

        /// <summary>
        /// 合并控件
        /// </summary>
        /// <param name="controlNodeName">控件节点名称</param>
        /// <param name="rules">合并规则</param>
        protected virtual void MergeControlNode(string controlNodeName, List<MultipleRule> rules)
        {
            // When the loops finish, standardControls holds one node per distinct name across both
            // documents. multipleControls holds the custom-side node for each name seen a second
            // time.
            Dictionary<string, XmlNode> standardControls = new Dictionary<string, XmlNode>();
            Dictionary<string, XmlNode> multipleControls = new Dictionary<string, XmlNode>();

            string controlName = null;
            // For controlNodeName "Buttons" the query is "/Data/Buttons/Control". Each Control
            // element is keyed by the value of its Name child.
            foreach (XmlNode element in this.StandardXml.SelectNodes("/Data/" + controlNodeName + "/Control"))
            {
                controlName = XmlLibrary.GetChildNodeValue(element, "Name");
                // Within the standard document the first element with a given name wins, and later
                // duplicates are ignored.
                if (!standardControls.ContainsKey(controlName))
                {
                    standardControls.Add(controlName, element);
                }
            }

            foreach (XmlNode element in this.CustomXml.SelectNodes("/Data/" + controlNodeName + "/Control"))
            {
                controlName = XmlLibrary.GetChildNodeValue(element, "Name");
                // Worked example: standard has A, and custom has A, B, B. Custom A goes to
                // multipleControls. The first custom B is added as new and the loop continues. The
                // second B now finds a key, so it is set aside and later merged with the first
                // custom B.
                if (!standardControls.ContainsKey(controlName))
                {
                    standardControls.Add(controlName, element);
                    continue;
                }

                if (!multipleControls.ContainsKey(controlName))
                {
                    multipleControls.Add(controlName, element);
                }
            }

            foreach (string key in multipleControls.Keys)
            {
                // The merged node replaces the indexed entry, and Result is passed as the document
                // the merged node is built in.
                standardControls[key] = XmlLibrary.MergeXmlNode(
                                        this.Result,
                                        standardControls[key],
                                        multipleControls[key],
                                        rules);
            }

            //merge result
            XmlNode result = this.Result.CreateNode(XmlNodeType.Element, controlNodeName, null);
            // Only the Control elements are carried over. The wrapper named after controlNodeName
            // is created fresh, so attributes of the source containers are not copied.
            foreach (XmlNode xn in standardControls.Values)
            {
                // A deep import copies each node into Result. This includes merged nodes that may
                // already belong to Result.
                result.AppendChild(this.Result.ImportNode(xn, true));
            }
            this.Result.DocumentElement.AppendChild(result);
        }

        /// <summary>
        /// 合并控件节点
        /// </summary>
        /// <param name="standardNode">标准 Xml 节点</param>
        /// <param name="customNode">自定义 Xml 节点</param>
        /// <param name="rules">合并规则</param>
        /// <returns>合并后的节点</returns>
        protected XmlNode MergeControlNode(XmlNode standardNode, XmlNode customNode, List<MultipleRule> rules)
        {
            // If either side is missing, the other is returned as is, without importing, so it is
            // still owned by its source document. Null is returned if both are missing.
            if (standardNode == null || customNode == null)
            {
                return standardNode != null ? standardNode : customNode;
            }

            Dictionary<string, XmlNode> standardControls = new Dictionary<string, XmlNode>();
            Dictionary<string, XmlNode> multipleControls = new Dictionary<string, XmlNode>();

            string controlName = null;
            // Walks the direct children of the node rather than an XPath query, keying each child
            // by its Name child value.
            foreach (XmlNode element in standardNode.ChildNodes)
            {
                controlName = XmlLibrary.GetChildNodeValue(element as XmlElement, "Name");
                if (!standardControls.ContainsKey(controlName))
                {
                    standardControls.Add(controlName, element);
                }
            }

            foreach (XmlNode element in customNode.ChildNodes)
            {
                controlName = XmlLibrary.GetChildNodeValue(element as XmlElement, "Name");
                if (!standardControls.ContainsKey(controlName))
                {
                    standardControls.Add(controlName, element);
                    continue;
                }

                if (!multipleControls.ContainsKey(controlName))
                {
                    multipleControls.Add(controlName, element);
                }
            }

            foreach (string key in multipleControls.Keys)
            {
                standardControls[key] = XmlLibrary.MergeXmlNode(
                                        this.Result,
                                        standardControls[key],
                                        multipleControls[key],
                                        rules);
            }

            //merge result
            XmlNode result = this.Result.ImportNode(standardNode, false) as XmlNode;
            // The shallow import keeps the standard node's name and attributes but none of its
            // children. The children are then rebuilt from the merged dictionary.
            foreach (XmlNode xn in standardControls.Values)
            {
                result.AppendChild(this.Result.ImportNode(xn, true));
            }

            return result;
        }

        /// <summary>
        /// 合并 DataGrid 事件节点
        /// </summary>
        /// <param name="DataGridNode">DataGrid 节点</param>
        /// <param name="standardEvent">标准事件节点</param>
        /// <param name="customEvent">自定义事件节点</param>
        protected void MergeEventDeclareNode(XmlNode DataGridNode, XmlNode standardEvent, XmlNode customEvent)
        {
            // Nothing is added when there is no grid node to attach to or when neither side has an
            // event declaration.
            if (DataGridNode == null || (standardEvent == null && customEvent == null))
            {
                return;
            }

            XmlNode result = null;
            // The standard declaration is the base, and the custom one is used alone only when the
            // standard one is absent.
            if (standardEvent != null)
            {
                result = this.Result.ImportNode(standardEvent, true);
            }
            else
            {
                result = this.Result.ImportNode(customEvent, true);
            }


            // When both sides exist, each custom Event child is matched against the standard
            // events by its Value attribute, and only unmatched ones are appended. Example:
            // standard Click and custom Click and Load give Click once plus Load.
            if (standardEvent != null && customEvent != null)
            {
                XmlNode eventNode = null;
                string eventName = null;
                foreach (XmlNode element in customEvent.ChildNodes)
                {
                    eventName = XmlLibrary.GetStringAttribute(element as XmlElement, "Value");
                    eventNode = standardEvent.SelectSingleNode("Event[@Value='" + eventName + "']");
                    if (eventNode != null)
                    {
                        eventNode.Attributes["Value"].Value = eventName;
                    }
                    else
                    {
                        result.AppendChild(this.Result.ImportNode(element, true));
                    }

                    eventNode = null;
                }
            }

            if (result != null)
            {
                // DataGridNode belongs to Result, so the imported copy can be appended directly.
                DataGridNode.AppendChild(result);
            }
        }

        /// <summary>
        /// 合并 DataGrid 列
        /// </summary>
        /// <param name="DataGridNode">DataGrid 节点</param>
        /// <param name="rules">合并规则</param>
        /// <param name="gridNodeName">DataGrid 节点名称</param>
        protected void MergeDataGridColumns(XmlNode DataGridNode, List<MultipleRule> rules, string gridNodeName)
        {
            // Without a grid node there is nowhere to place columns, so the standard and custom
            // documents are not read.
            if (DataGridNode == null)
            {
                return;
            }
            Dictionary<string, XmlNode> standardDataGridColumns = new Dictionary<string, XmlNode>();
            Dictionary<string, XmlNode> multipleDataGridColumns = new Dictionary<string, XmlNode>();

            string columnMappingName = null;
            // Columns are the Field elements under "/Data/{gridNodeName}", keyed by their
            // MappingName attribute. The first one with each mapping name in the standard document
            // wins.
            foreach (XmlNode element in this.StandardXml.SelectNodes("/Data/" + gridNodeName + "/Field"))
            {
                columnMappingName = XmlLibrary.GetStringAttribute(element as XmlElement, "MappingName");
                if (!standardDataGridColumns.ContainsKey(columnMappingName))
                {
                    standardDataGridColumns.Add(columnMappingName, element);
                }
            }

            foreach (XmlNode element in this.CustomXml.SelectNodes("/Data/" + gridNodeName + "/Field"))
            {
                columnMappingName = XmlLibrary.GetStringAttribute(element as XmlElement, "MappingName");
                // The same indexing as the control merge, written with else-if instead of
                // continue. A repeated custom-only mapping name is merged with its first custom
                // occurrence.
                if (!standardDataGridColumns.ContainsKey(columnMappingName))
                {
                    standardDataGridColumns.Add(columnMappingName, element);
                }
                else if (!multipleDataGridColumns.ContainsKey(columnMappingName))
                {
                    multipleDataGridColumns.Add(columnMappingName, element);
                }
            }

            foreach (string key in multipleDataGridColumns.Keys)
            {
                standardDataGridColumns[key] = XmlLibrary.MergeXmlNode(
                                        this.Result,
                                        standardDataGridColumns[key],
                                        multipleDataGridColumns[key],
                                        rules);
            }

            //合并结果
            foreach (XmlNode colum in standardDataGridColumns.Values)
            {
                // Each column, merged or not, is deep-imported and appended after any Event
                // element already added by MergeGrid.
                DataGridNode.AppendChild(this.Result.ImportNode(colum, true));
            }
        }

        /// <summary>
        /// 合并根节点
        /// </summary>
        protected virtual void MergeRootNode()
        {
            // The root's attributes are merged by XmlLibrary, and the returned node becomes
            // Result's single document element. XmlDocument rejects a second document element, so
            // this runs at most once per Result.
            XmlNode result = XmlLibrary.MergeXmlNodeAttributes(this.Result,
                                                        this.StandardXml.DocumentElement,
                                                        this.CustomXml.DocumentElement);
            if (result != null)
            {
                this.Result.AppendChild(result);
            }
        }

        /// <summary>
        /// 合并文档节点
        /// </summary>
        /// <param name="documentNodeName">文档节点名称</param>
        protected void SimpleMergeDocumentNodes(string documentNodeName)
        {
            // Skips a null or empty name instead of building a query like "/Data/".
            if (string.IsNullOrEmpty(documentNodeName))
            {
                return;
            }

            XmlNodeList stardardNodes = this.StandardXml.SelectNodes("/Data/" + documentNodeName);
            XmlNodeList customNodes = this.CustomXml.SelectNodes("/Data/" + documentNodeName);

            // No de-duplication is done. All standard matches are appended, then all custom
            // matches, so a section present in both documents appears twice in Result.
            foreach (XmlNode node in stardardNodes)
            {
                this.Result.DocumentElement.AppendChild(this.Result.ImportNode(node, true));
            }

            foreach (XmlNode node in customNodes)
            {
                this.Result.DocumentElement.AppendChild(this.Result.ImportNode(node, true));
            }
        }

        /// <summary>
        /// 合并 DataGrid 节点
        /// </summary>
        /// <param name="gridNodeName">DataGrid 节点名称</param>
        protected void MergeGrid(string gridNodeName)
        {
            // Only the first grid node with this name is used from each document.
            XmlNode standardNode = this.StandardXml.SelectSingleNode("/Data/" + gridNodeName);
            XmlNode customNode = this.CustomXml.SelectSingleNode("/Data/" + gridNodeName);
            XmlNode dgResult = XmlLibrary.MergeXmlNodeAttributes(this.Result, standardNode, customNode);

            // If the attribute merge produces nothing, no events, columns or grid node are added.
            if (dgResult == null)
            {
                return;
            }
            // Events are merged before columns, so inside the grid node the Event element precedes
            // the Field columns. The indexer picks the first child element named Event on each
            // side.
            MergeEventDeclareNode(dgResult,
                                    standardNode == null ? null : standardNode["Event"],
                                    customNode == null ? null : customNode["Event"]);

            List<MultipleRule> rules = new List<MultipleRule>();
            // Every column merge in this grid receives this one rule.
            rules.Add(new MultipleRule("Field", "Value"));
            MergeDataGridColumns(dgResult, rules, gridNodeName);

            if (dgResult != null)
            {
                this.Result.DocumentElement.AppendChild(dgResult);
            }
        }

        /// <summary>
        /// 合并事件节点
        /// </summary>
        protected void MergeEvents()
        {
            // A new Events container is filled in a fixed order: frmDetail, frmMain,
            // DetailControl, MainControl. It is then appended to the root, so the root must
            // already exist.
            XmlNode eventsNode = this.Result.CreateNode(XmlNodeType.Element, "Events", null);
            MergeFormEvent(eventsNode, "frmDetail");
            MergeFormEvent(eventsNode, "frmMain");
            MergeControlEvent(eventsNode, "DetailControl");
            MergeControlEvent(eventsNode, "MainControl");
            this.Result.DocumentElement.AppendChild(eventsNode);
        }

        /// <summary>
        /// 合并 Form 事件
        /// </summary>
        /// <param name="eventsNode">事件节点</param>
        /// <param name="frmName">Form 名称</param>
        protected virtual void MergeFormEvent(XmlNode eventsNode, string frmName)
        {
            // Only the first match for the form is taken from each document.
            XmlNode standardEvent = this.StandardXml.SelectSingleNode("/Data/Events/" + frmName);
            XmlNode customEvent = this.CustomXml.SelectSingleNode("/Data/Events/" + frmName);
            XmlNode result = XmlLibrary.MergeXmlNode(this.Result, standardEvent, customEvent);
            // A form with no events in either document adds nothing to the container.
            if (result != null)
            {
                eventsNode.AppendChild(result);
            }
        }

        /// <summary>
        /// 合并子控件事件
        /// </summary>
        /// <param name="eventsNode">事件节点</param>
        /// <param name="controlFormType">控件所属窗体类型</param>
        protected virtual void MergeControlEvent(XmlNode eventsNode, string controlFormType)
        {
            // standardEvents ends with one ControlName element per distinct Value. multipleEvents
            // holds the custom elements whose Value was already present.
            Dictionary<string, XmlNode> standardEvents = new Dictionary<string, XmlNode>();
            Dictionary<string, XmlNode> multipleEvents = new Dictionary<string, XmlNode>();

            // 处理标准文件
            string controlName = null;
            // ControlName elements are keyed by their Value attribute rather than by a Name child.
            foreach (XmlNode element in this.StandardXml.SelectNodes("/Data/Events/" + controlFormType + "/ControlName"))
            {
                controlName = XmlLibrary.GetStringAttribute(element as XmlElement, "Value");
                if (!standardEvents.ContainsKey(controlName))
                {
                    standardEvents.Add(controlName, element);
                }
            }

            // 合并标准或自定义文件
            foreach (XmlNode element in this.CustomXml.SelectNodes("/Data/Events/" + controlFormType + "/ControlName"))
            {
                controlName = XmlLibrary.GetStringAttribute(element as XmlElement, "Value");
                if (!standardEvents.ContainsKey(controlName))
                {
                    standardEvents.Add(controlName, element);
                }
                else if (!multipleEvents.ContainsKey(controlName))
                {
                    multipleEvents.Add(controlName, element);
                }
            }

            // 进行合并
            foreach (string key in multipleEvents.Keys)
            {
                // Event merging goes through MergeEventContent rather than XmlLibrary, so the
                // event children are combined by element name.
                standardEvents[key] = MergeEventContent(standardEvents[key], multipleEvents[key]);
            }


            // build result
            XmlNode result = this.Result.CreateNode(XmlNodeType.Element, controlFormType, null);
            // Even when neither document has controls of this type, an empty container named
            // controlFormType is still appended.
            foreach (XmlNode xn in standardEvents.Values)
            {
                result.AppendChild(this.Result.ImportNode(xn, true));
            }
            eventsNode.AppendChild(result);
        }

        /// <summary>
        /// 合并事件节点
        /// </summary>
        /// <param name="standardEvent">标准文档事件定义</param>
        /// <param name="customEvent">自定义文档事件定义</param>
        /// <returns>合并后的事件定义</returns>
        protected virtual XmlNode MergeEventContent(XmlNode standardEvent, XmlNode customEvent)
        {
            // If one side is missing, the other is deep-imported into Result unchanged.
            if (standardEvent == null || customEvent == null)
            {
                return this.Result.ImportNode((standardEvent == null ? customEvent : standardEvent), true);
            }

            // The base is a copy of the standard event. For each custom child, a missing element
            // name is appended first, and then the first result child with that name takes the
            // custom InnerXml. Example: standard Click with A, and custom Click with B and Load
            // with C, give Click with B and Load with C.
            XmlNode result = this.Result.ImportNode(standardEvent, true);
            XmlNode eventNode = null;
            foreach (XmlNode node in customEvent.ChildNodes)
            {
                eventNode = standardEvent.SelectSingleNode(node.Name);
                if (eventNode == null)
                {
                    result.AppendChild(this.Result.ImportNode(node, true));
                }

                result[node.Name].InnerXml = node.InnerXml;
                eventNode = null;
            }
            return result;
        }
    }
}
