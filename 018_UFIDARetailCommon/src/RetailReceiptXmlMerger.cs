/*
 * Builds the merged receipt-screen configuration in Result from the standard XML and the localized
 * XML, one top-level section at a time. Merge calls one step per section. Each step reads the same
 * XPath from StandardXml and CustomXml and appends at most one node to Result.DocumentElement, so
 * the call order fixes the section order in the output. When only one side has a section, a deep
 * copy of it is imported, and when neither has it, nothing is added. When both have it, the step
 * calls an XmlLibrary merge, appends the custom children after the standard ones, or matches
 * children by a key attribute.
 */
using System.Collections.Generic;
using System.Xml;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Common
{
    /// <summary>
    /// 零售开单界面xml合并器
    /// </summary>
    public class RetailReceiptXmlMerger : XmlMergerBase
    {
        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="standradXml">标准版xml</param>
        /// <param name="customXml">本地化xml</param>
        public RetailReceiptXmlMerger(XmlDocument standradXml, XmlDocument customXml)
            : base(standradXml, customXml)
        { }

        /// <summary>
        /// 合并方法
        /// </summary>
        public override void Merge()
        {
            // Every later step appends to Result.DocumentElement, so the document element has to
            // exist before they run. MergeRootNode is called first, and reordering the remaining
            // calls reorders the sections in the merged output.
            this.MergeRootNode();
            this.MergeSingleItemNode();
            this.MergeDisacountNode();
            this.MergeInputAreaNode();
            this.MergeFunctionAreaNode();
            this.MergeColorControlNode();
            this.MergeGridColorControlNode();
            this.MergeFontControlNode();
            this.MergeVipConsumerNode();
            this.MergeCorpLogoNode();
            this.MergeItemPickerNode();
            this.MergeFreeItemNode();
            this.MergeNeedModifyNode();
            this.MergeSecondDevNode();
        }

        /// <summary>
        /// 合并二开界面元素配置节点
        /// </summary>
        private void MergeSecondDevNode()
        {
            XmlNode destNode = null;
            // SelectSingleNode takes only the first match, so a second 开单界面二开事件 element in either
            // document is ignored.
            XmlNode xSourceDev = this.StandardXml.SelectSingleNode("/Root/开单界面二开事件");
            XmlNode xCustomDev = this.CustomXml.SelectSingleNode("/Root/开单界面二开事件");

            // 标准版或本地化任一方为null 则将另一方添加到Result中
            if (xSourceDev == null || xCustomDev == null)
            {
                // Whichever side exists is deep-imported, so Result owns a copy and the inputs are
                // untouched. With both absent nothing is appended, and the early return skips the
                // rest.
                destNode = xSourceDev == null ? xCustomDev : xSourceDev;
                if (destNode != null)
                {
                    this.Result.DocumentElement.AppendChild(this.Result.ImportNode(destNode, true));
                }

                return;
            }

            // 标准版和本地化都不为null的情况下则进行算法
            XmlNode xDevNode = this.Result.CreateNode(XmlNodeType.Element, "开单界面二开事件", null);

            // The wrapper above is a new element rather than an import of either side, so
            // attributes on the two 开单界面二开事件 elements are not carried over. The XmlNode indexer
            // returns the first child element with the given name, or null.
            XmlNode xSourceDevAfterSaveEvents = xSourceDev["保存前事件"];
            XmlNode xCustomDevAfterSaveEvents = xCustomDev["保存前事件"];

            // 标准版或本地化任一方为null
            if (xSourceDevAfterSaveEvents == null || xCustomDevAfterSaveEvents == null)
            {
                destNode = xSourceDevAfterSaveEvents == null ? xCustomDevAfterSaveEvents : xSourceDevAfterSaveEvents;
                if (destNode != null)
                {
                    xDevNode.AppendChild(this.Result.ImportNode(destNode, true));
                }
            }
            else
            {
                // 标准版和本地化都不为null的情况下则进行算法
                destNode = this.Result.ImportNode(xSourceDevAfterSaveEvents, true);
                // When both sides have 保存前事件, the standard element is deep-copied with its
                // attributes and every custom child is appended after its children, with no key
                // matching. For example, standard {A,B} and custom {B,C} give A,B,B,C, and the
                // custom element's own attributes are dropped.
                foreach (XmlNode customNode in xCustomDevAfterSaveEvents.ChildNodes)
                {
                    destNode.AppendChild(this.Result.ImportNode(customNode, true));
                }

                xDevNode.AppendChild(destNode);
            }

            // 保存后事件 follows the same rule as 保存前事件 and is appended after it, so the wrapper's
            // children keep that order.
            XmlNode xSourceDevBeforeSaveEvents = xSourceDev["保存后事件"];
            XmlNode xCustomDevBeforeSaveEvents = xCustomDev["保存后事件"];

            // 标准版或本地化任一方为null
            if (xSourceDevBeforeSaveEvents == null || xCustomDevBeforeSaveEvents == null)
            {
                destNode = xSourceDevBeforeSaveEvents == null ? xCustomDevBeforeSaveEvents : xSourceDevBeforeSaveEvents;
                if (destNode != null)
                {
                    xDevNode.AppendChild(this.Result.ImportNode(destNode, true));
                }
            }
            else
            {
                // 标准版和本地化都不为null的情况下则进行算法
                destNode = this.Result.ImportNode(xSourceDevBeforeSaveEvents, true);
                foreach (XmlNode customNode in xCustomDevBeforeSaveEvents.ChildNodes)
                {
                    destNode.AppendChild(this.Result.ImportNode(customNode, true));
                }

                xDevNode.AppendChild(destNode);
            }

            // The wrapper is added only if at least one of the two event lists was found, so no
            // empty 开单界面二开事件 element reaches Result.
            if (xDevNode.ChildNodes.Count > 0)
            {
                this.Result.DocumentElement.AppendChild(xDevNode);
            }
        }

        /// <summary>
        /// 合并修改界面元素配置节点
        /// </summary>
        private void MergeNeedModifyNode()
        {
            XmlNode sourceNeedModifynode = this.StandardXml.SelectSingleNode("/Root/NeedModify");
            XmlNode customNeedModifynode = this.CustomXml.SelectSingleNode("/Root/NeedModify");

            // No presence check precedes this call, so either input may be null. The section is
            // appended only when MergeXmlNodeAttributes returns a node.
            XmlNode xMergedNeedModifyNode = XmlLibrary.MergeXmlNodeAttributes(this.Result, sourceNeedModifynode, customNeedModifynode);
            if (xMergedNeedModifyNode != null)
            {
                this.Result.DocumentElement.AppendChild(xMergedNeedModifyNode);
            }
        }

        /// <summary>
        /// 合并免费赠品界面元素配置节点
        /// </summary>
        private void MergeFreeItemNode()
        {
            XmlNode sourceFreeItemNode = this.StandardXml.SelectSingleNode("/Root/FreeItemForm");
            XmlNode customFreeItemNode = this.CustomXml.SelectSingleNode("/Root/FreeItemForm");

            // FreeItemForm follows the NeedModify pattern: possibly null inputs go to
            // MergeXmlNodeAttributes, and only a non-null result is appended.
            XmlNode xMergedFreeItemNode = XmlLibrary.MergeXmlNodeAttributes(this.Result, sourceFreeItemNode, customFreeItemNode);
            if (xMergedFreeItemNode != null)
            {
                this.Result.DocumentElement.AppendChild(xMergedFreeItemNode);
            }
        }

        /// <summary>
        /// 合并商品检索界面元素配置节点
        /// </summary>
        private void MergeItemPickerNode()
        {
            XmlNode sourceItemPickerNode = this.StandardXml.SelectSingleNode("/Root/ItemPicker");
            XmlNode customItemPickerNode = this.CustomXml.SelectSingleNode("/Root/ItemPicker");

            // Unlike its neighbours, ItemPicker goes through MergeXmlNode rather than
            // MergeXmlNodeAttributes, and it is appended only when a node comes back.
            XmlNode xMergedItemPickerNode = XmlLibrary.MergeXmlNode(this.Result, sourceItemPickerNode, customItemPickerNode);
            if (xMergedItemPickerNode != null)
            {
                this.Result.DocumentElement.AppendChild(xMergedItemPickerNode);
            }
        }

        /// <summary>
        /// 合并企业Logo元素配置节点
        /// </summary>
        private void MergeCorpLogoNode()
        {
            XmlNode sourceCorpLogoNode = this.StandardXml.SelectSingleNode("/Root/CorpLogo");
            XmlNode customCorpLogoNode = this.CustomXml.SelectSingleNode("/Root/CorpLogo");

            // CorpLogo uses MergeXmlNodeAttributes, and possibly null inputs are passed straight
            // through.
            XmlNode xMergedCorpLogoNode = XmlLibrary.MergeXmlNodeAttributes(this.Result, sourceCorpLogoNode, customCorpLogoNode);
            if (xMergedCorpLogoNode != null)
            {
                this.Result.DocumentElement.AppendChild(xMergedCorpLogoNode);
            }
        }

        /// <summary>
        /// 合并会员元素配置节点
        /// </summary>
        private void MergeVipConsumerNode()
        {
            XmlNode sourceVipConsumerNode = this.StandardXml.SelectSingleNode("/Root/VipConsumer");
            XmlNode customVipConsumerNode = this.CustomXml.SelectSingleNode("/Root/VipConsumer");

            // This holder is shared by each of the single-side copies below.
            XmlNode vipNode = null;
            // 标准版或本地化任一方为null 则将另一方添加到Result中
            if (sourceVipConsumerNode == null || customVipConsumerNode == null)
            {
                vipNode = sourceVipConsumerNode == null ? customVipConsumerNode : sourceVipConsumerNode;
                if (vipNode != null)
                {
                    this.Result.DocumentElement.AppendChild(this.Result.ImportNode(vipNode, true));
                }

                return;
            }

            // Both VipConsumer elements exist from here on. The node returned here becomes the
            // parent of the subsections BaseInfo, ConsumerList and ConsumerNote, attached in that
            // order, and it is used without a null check.
            XmlNode vipConsumerNode = XmlLibrary.MergeXmlNodeAttributes(this.Result, sourceVipConsumerNode, customVipConsumerNode);

            // 会员基本资料元素
            XmlNode sourceBaseInfoNode = sourceVipConsumerNode.SelectSingleNode("BaseInfo");
            // The relative path looks only at direct children named BaseInfo and takes the first
            // one on each side.
            XmlNode customBaseInfoNode = customVipConsumerNode.SelectSingleNode("BaseInfo");
            if (sourceBaseInfoNode == null || customBaseInfoNode == null)
            {
                vipNode = sourceBaseInfoNode == null ? customBaseInfoNode : sourceBaseInfoNode;
                if (vipNode != null)
                {
                    vipConsumerNode.AppendChild(this.Result.ImportNode(vipNode, true));
                }
            }
            else
            // 标准版和本地化都不为null的情况下则进行算法
            {
                XmlNode xMergedVipBaseInfoNode = XmlLibrary.MergeXmlNodeAttributes(this.Result, sourceBaseInfoNode, customBaseInfoNode);
                // The first dictionary gathers each distinct MappingName from the standard list,
                // plus any custom entry whose key is new. The second holds the first custom entry
                // whose key was already taken, which is later merged into that slot.
                Dictionary<string, XmlNode> vipBaseInfoSource = new Dictionary<string, XmlNode>();
                Dictionary<string, XmlNode> vipBaseInfoCustom = new Dictionary<string, XmlNode>();
                string id;
                // A standard child that repeats an earlier MappingName is dropped, because only
                // the first one per key is stored.
                foreach (XmlNode node in sourceBaseInfoNode.ChildNodes)
                {
                    // Each child is cast to XmlElement, so BaseInfo may hold only elements; a
                    // comment child makes the cast throw InvalidCastException.
                    id = XmlLibrary.GetStringAttribute((XmlElement)node, "MappingName");
                    if (!vipBaseInfoSource.ContainsKey(id))
                    {
                        vipBaseInfoSource.Add(id, node);
                    }
                }
                foreach (XmlNode node in customBaseInfoNode.ChildNodes)
                {
                    id = XmlLibrary.GetStringAttribute((XmlElement)node, "MappingName");
                    // The check runs against the source dictionary, which by now also holds
                    // earlier new custom keys, so a repeated new custom key is merged rather than
                    // added twice. For example, standard {A,B} and custom {B',C,C'} give A, B
                    // merged with B', and C merged with C'.
                    if (!vipBaseInfoSource.ContainsKey(id))
                    {
                        vipBaseInfoSource.Add(id, node);
                    }
                    else if (!vipBaseInfoCustom.ContainsKey(id))// 确保customMenus没添加重复的元素
                    {
                        // A third entry with the same key, from either document, is dropped.
                        vipBaseInfoCustom.Add(id, node);
                    }
                }
                // Looping over the custom dictionary while assigning into the source dictionary
                // works because only the source is modified. MergeXmlNode receives the standard
                // node first and the custom node second.
                foreach (string key in vipBaseInfoCustom.Keys)
                {
                    vipBaseInfoSource[key] = XmlLibrary.MergeXmlNode(Result, vipBaseInfoSource[key], vipBaseInfoCustom[key]);
                }
                // Every stored node, whether from StandardXml, CustomXml or MergeXmlNode, is
                // deep-imported again, so the merged BaseInfo holds copies owned by Result.
                foreach (XmlNode node in vipBaseInfoSource.Values)
                {
                    xMergedVipBaseInfoNode.AppendChild(this.Result.ImportNode(node, true));
                }
                // The rebuilt BaseInfo takes its attributes from MergeXmlNodeAttributes and its
                // children from the dictionary above.
                vipConsumerNode.AppendChild(xMergedVipBaseInfoNode);
            }

            // 零售常量设置:显示会员列表元素
            XmlNode sourceVipListNode = sourceVipConsumerNode.SelectSingleNode("ConsumerList");
            // ConsumerList repeats the BaseInfo algorithm but keys its children by the Name
            // attribute instead of MappingName.
            XmlNode customVipListNode = customVipConsumerNode.SelectSingleNode("ConsumerList");
            // 标准版或本地化任一方为null 则将另一方添加到Result中
            if (sourceVipListNode == null || customVipListNode == null)
            {
                // When only one side has ConsumerList, it is copied whole and its children are not
                // re-keyed.
                vipNode = sourceVipListNode == null ? customVipListNode : sourceVipListNode;
                if (vipNode != null)
                {
                    vipConsumerNode.AppendChild(this.Result.ImportNode(vipNode, true));
                }
            }
            else
            // 标准版和本地化都不为null的情况下则进行算法
            {
                XmlNode xMergedVipBaseInfoNode = XmlLibrary.MergeXmlNodeAttributes(this.Result, sourceVipListNode, customVipListNode);
                Dictionary<string, XmlNode> vipBaseInfoSource = new Dictionary<string, XmlNode>();
                Dictionary<string, XmlNode> vipBaseInfoCustom = new Dictionary<string, XmlNode>();
                string id;
                foreach (XmlNode node in sourceVipListNode.ChildNodes)
                {
                    // Name is the key here, so ConsumerList children with equal Name values count
                    // as one entry.
                    id = XmlLibrary.GetStringAttribute((XmlElement)node, "Name");
                    if (!vipBaseInfoSource.ContainsKey(id))
                    {
                        vipBaseInfoSource.Add(id, node);
                    }
                }
                foreach (XmlNode node in customVipListNode.ChildNodes)
                {
                    id = XmlLibrary.GetStringAttribute((XmlElement)node, "Name");
                    if (!vipBaseInfoSource.ContainsKey(id))
                    {
                        vipBaseInfoSource.Add(id, node);
                    }
                    else if (!vipBaseInfoCustom.ContainsKey(id))// 确保customMenus没添加重复的元素
                    {
                        vipBaseInfoCustom.Add(id, node);
                    }
                }
                foreach (string key in vipBaseInfoCustom.Keys)
                {
                    vipBaseInfoSource[key] = XmlLibrary.MergeXmlNode(Result, vipBaseInfoSource[key], vipBaseInfoCustom[key]);
                }
                foreach (XmlNode node in vipBaseInfoSource.Values)
                {
                    xMergedVipBaseInfoNode.AppendChild(this.Result.ImportNode(node, true));
                }
                vipConsumerNode.AppendChild(xMergedVipBaseInfoNode);
            }

            // 零售常量设置:会员提示语元素
            XmlNode sourceVipNoteNode = sourceVipConsumerNode.SelectSingleNode("ConsumerNote");
            // ConsumerNote uses the same Name-keyed merge as ConsumerList.
            XmlNode customVipNoteNode = customVipConsumerNode.SelectSingleNode("ConsumerNote");
            // 标准版或本地化任一方为null 则将另一方添加到Result中
            if (sourceVipNoteNode == null || customVipNoteNode == null)
            {
                vipNode = sourceVipNoteNode == null ? customVipNoteNode : sourceVipNoteNode;
                if (vipNode != null)
                {
                    vipConsumerNode.AppendChild(this.Result.ImportNode(vipNode, true));
                }
            }
            else
            // 标准版和本地化都不为null的情况下则进行算法
            {
                XmlNode xMergedVipBaseInfoNode = XmlLibrary.MergeXmlNodeAttributes(this.Result, sourceVipNoteNode, customVipNoteNode);
                Dictionary<string, XmlNode> vipBaseInfoSource = new Dictionary<string, XmlNode>();
                Dictionary<string, XmlNode> vipBaseInfoCustom = new Dictionary<string, XmlNode>();
                string id;
                foreach (XmlNode node in sourceVipNoteNode.ChildNodes)
                {
                    id = XmlLibrary.GetStringAttribute((XmlElement)node, "Name");
                    if (!vipBaseInfoSource.ContainsKey(id))
                    {
                        vipBaseInfoSource.Add(id, node);
                    }
                }
                foreach (XmlNode node in customVipNoteNode.ChildNodes)
                {
                    id = XmlLibrary.GetStringAttribute((XmlElement)node, "Name");
                    if (!vipBaseInfoSource.ContainsKey(id))
                    {
                        vipBaseInfoSource.Add(id, node);
                    }
                    else if (!vipBaseInfoCustom.ContainsKey(id))// 确保customMenus没添加重复的元素
                    {
                        vipBaseInfoCustom.Add(id, node);
                    }
                }
                foreach (string key in vipBaseInfoCustom.Keys)
                {
                    vipBaseInfoSource[key] = XmlLibrary.MergeXmlNode(Result, vipBaseInfoSource[key], vipBaseInfoCustom[key]);
                }
                foreach (XmlNode node in vipBaseInfoSource.Values)
                {
                    xMergedVipBaseInfoNode.AppendChild(this.Result.ImportNode(node, true));
                }
                vipConsumerNode.AppendChild(xMergedVipBaseInfoNode);
            }

            // VipConsumer is appended only after all three subsections are attached, so it enters
            // Result already complete.
            this.Result.DocumentElement.AppendChild(vipConsumerNode);
        }

        /// <summary>
        /// 合并字体控制元素配置节点
        /// </summary>
        private void MergeFontControlNode()
        {
            XmlNode sourceColorControlNode = this.StandardXml.SelectSingleNode("/Root/字体控制");
            XmlNode customColorControlNode = this.CustomXml.SelectSingleNode("/Root/字体控制");


            // 标准版或本地化任一方为null 则将另一方添加到Result中
            if (sourceColorControlNode == null || customColorControlNode == null)
            {
                XmlNode destNode = sourceColorControlNode == null ? customColorControlNode : sourceColorControlNode;
                if (destNode != null)
                {
                    this.Result.DocumentElement.AppendChild(this.Result.ImportNode(destNode, true));
                }

                return;
            }

            // With both sides present, 字体控制 goes through MergeXmlNode, while the two colour
            // sections use MergeXmlNodeAttributes. The result is appended without a null check.
            XmlNode mergedColorControlNode = XmlLibrary.MergeXmlNode(this.Result, sourceColorControlNode, customColorControlNode);
            this.Result.DocumentElement.AppendChild(mergedColorControlNode);
        }

        /// <summary>
        /// 合并网格颜色控制元素配置节点
        /// </summary>
        private void MergeGridColorControlNode()
         {
            XmlNode sourceColorControlNode = this.StandardXml.SelectSingleNode("/Root/网格颜色控制");
            XmlNode customColorControlNode = this.CustomXml.SelectSingleNode("/Root/网格颜色控制");

            // 标准版或本地化任一方为null 则将另一方添加到Result中
            if (sourceColorControlNode == null || customColorControlNode == null)
            {
                XmlNode destNode = sourceColorControlNode == null ? customColorControlNode : sourceColorControlNode;
                if (destNode != null)
                {
                    this.Result.DocumentElement.AppendChild(this.Result.ImportNode(destNode, true));
                }

                return;
            }

            // 网格颜色控制 reaches MergeXmlNodeAttributes only when both sides exist, and the null check
            // guards the append.
            XmlNode mergedColorControlNode = XmlLibrary.MergeXmlNodeAttributes(this.Result, sourceColorControlNode, customColorControlNode);
            if (mergedColorControlNode != null)
            {
                this.Result.DocumentElement.AppendChild(mergedColorControlNode);
            }
        }

        /// <summary>
        /// 合并颜色控制元素配置节点
        /// </summary>
        private void MergeColorControlNode()
        {
            XmlNode sourceColorControlNode = this.StandardXml.SelectSingleNode("/Root/颜色控制");
            XmlNode customColorControlNode = this.CustomXml.SelectSingleNode("/Root/颜色控制");

            // 标准版或本地化任一方为null 则将另一方添加到Result中
            if (sourceColorControlNode == null || customColorControlNode == null)
            {
                XmlNode destNode = sourceColorControlNode == null ? customColorControlNode : sourceColorControlNode;
                if (destNode != null)
                {
                    this.Result.DocumentElement.AppendChild(this.Result.ImportNode(destNode, true));
                }

                return;
            }

            // 颜色控制 follows the same path as 网格颜色控制 and lands before it in Result, because Merge
            // calls this step first.
            XmlNode mergedColorControlNode = XmlLibrary.MergeXmlNodeAttributes(this.Result, sourceColorControlNode, customColorControlNode);
            if (mergedColorControlNode != null)
            {
                this.Result.DocumentElement.AppendChild(mergedColorControlNode);
            }
        }

        /// <summary>
        /// 合并单条商品选择框配置节点
        /// </summary>
        private void MergeSingleItemNode()
        {
            // Only SingleItem under 开单实体区 is read, so other children of 开单实体区 in either document
            // are not carried into Result.
            XmlNode sourceSingleItemNode = this.StandardXml.SelectSingleNode("/Root/开单实体区/SingleItem");
            XmlNode customSingleItemNode = this.CustomXml.SelectSingleNode("/Root/开单实体区/SingleItem");


            // 标准版或本地化任一方为null 则将另一方添加到Result中
            if (sourceSingleItemNode == null || customSingleItemNode == null)
            {
                XmlNode destNode = sourceSingleItemNode == null ? customSingleItemNode : sourceSingleItemNode;
                if (destNode != null)
                {
                    // The single present SingleItem is wrapped in a new 开单实体区 element, so the
                    // output keeps the same two-level path.
                    XmlNode xMainAreaNode = this.Result.CreateNode(XmlNodeType.Element, "开单实体区", null);
                    xMainAreaNode.AppendChild(this.Result.ImportNode(destNode, true));
                    this.Result.DocumentElement.AppendChild(xMainAreaNode);
                }

                return;
            }

            // 标准版和本地化都不为null的情况下则进行算法
            Dictionary<string, XmlNode> singleItemListSource = new Dictionary<string, XmlNode>();
            // SingleItem children are matched by MappingName with the same keyed algorithm as the
            // VIP BaseInfo list. New custom keys are added, and the first custom repeat of a key
            // is merged into the stored node with MergeXmlNode.
            Dictionary<string, XmlNode> singleItemListCustom = new Dictionary<string, XmlNode>();
            string id;
            foreach (XmlNode node in sourceSingleItemNode.ChildNodes)
            {
                // The cast requires every SingleItem child to be an element.
                id = XmlLibrary.GetStringAttribute((XmlElement)node, "MappingName");
                if (!singleItemListSource.ContainsKey(id))
                {
                    singleItemListSource.Add(id, node);
                }
            }
            foreach (XmlNode node in customSingleItemNode.ChildNodes)
            {
                id = XmlLibrary.GetStringAttribute((XmlElement)node, "MappingName");
                if (!singleItemListSource.ContainsKey(id))
                {
                    singleItemListSource.Add(id, node);
                }
                else if (!singleItemListCustom.ContainsKey(id))// 确保customMenus没添加重复的元素
                {
                    singleItemListCustom.Add(id, node);
                }
            }

            foreach (string key in singleItemListCustom.Keys)
            {
                singleItemListSource[key] = XmlLibrary.MergeXmlNode(this.Result, singleItemListSource[key], singleItemListCustom[key]);
            }

            // The parent 开单实体区 is created fresh, so its attributes on either side are dropped,
            // while SingleItem keeps the attributes merged by MergeXmlNodeAttributes.
            XmlNode xMergedMainAreaNode = this.Result.CreateNode(XmlNodeType.Element, "开单实体区", null);
            XmlNode xMergedSingleItemListNode = XmlLibrary.MergeXmlNodeAttributes(this.Result, sourceSingleItemNode, customSingleItemNode);

            // Children are added to the merged SingleItem before it is attached, so the whole
            // subtree enters Result in one append.
            foreach (XmlNode node in singleItemListSource.Values)
            {
                xMergedSingleItemListNode.AppendChild(this.Result.ImportNode(node, true));
            }

            xMergedMainAreaNode.AppendChild(xMergedSingleItemListNode);
            this.Result.DocumentElement.AppendChild(xMergedMainAreaNode);
        }

        /// <summary>
        /// 合并折扣配置节点
        /// </summary>
        private void MergeDisacountNode()
        {
            XmlNode sourceDevNode = this.StandardXml.SelectSingleNode("/Root/折扣");
            XmlNode customDevNode = this.CustomXml.SelectSingleNode("/Root/折扣");
            // 折扣 is handed to MergeXmlNode even when either side may be null, and it is appended
            // only when a node comes back.
            XmlNode xMergedDevNode = XmlLibrary.MergeXmlNode(this.Result, sourceDevNode, customDevNode);
            if (xMergedDevNode != null)
            {
                this.Result.DocumentElement.AppendChild(xMergedDevNode);
            }
        }

        /// <summary>
        /// 合并录入区配置节点
        /// </summary>
        private void MergeInputAreaNode()
        {
            // The 录入区 wrapper is built up front and filled with up to three subsections in a fixed
            // order: 商品填充事件, 填充完商品档案数据, then 填充完商品所有数据事件. Other children of 录入区 are not read.
            XmlNode xInputAreaNode = this.Result.CreateNode(XmlNodeType.Element, "录入区", null);
            XmlNode sourceSetSomeItemsNode = this.StandardXml.SelectSingleNode("/Root/录入区/商品填充事件");
            XmlNode customSetSomeItemsNode = this.CustomXml.SelectSingleNode("/Root/录入区/商品填充事件");

            /////////////////////////////////////////////// 商品填充事件 //////////////////////////////////////////////
            // 设置部分商品信息
            // 标准版或本地化任一方为null 则将另一方添加到Result中
            if (sourceSetSomeItemsNode == null || customSetSomeItemsNode == null)
            {
                XmlNode destNode = sourceSetSomeItemsNode == null ? customSetSomeItemsNode : sourceSetSomeItemsNode;
                if (destNode != null)
                {
                    xInputAreaNode.AppendChild(this.Result.ImportNode(destNode, true));
                }
            }
            // 标准版和本地化都不为null的情况下则进行算法
            else
            {
                Dictionary<string, XmlNode> setSomeItemsSource = new Dictionary<string, XmlNode>();
                Dictionary<string, XmlNode> setSomeItemsCustom = new Dictionary<string, XmlNode>();
                string id;
                foreach (XmlNode node in sourceSetSomeItemsNode.ChildNodes)
                {
                    // 商品填充事件 entries are keyed by their 网格列 attribute, so two entries for the same
                    // column are merged rather than both kept.
                    id = XmlLibrary.GetStringAttribute((XmlElement)node, "网格列");
                    if (!setSomeItemsSource.ContainsKey(id))
                    {
                        setSomeItemsSource.Add(id, node);
                    }
                }

                // A custom child with a new column key is added as it is. The first custom child
                // repeating a key is set aside for merging, and any later repeat is dropped.
                foreach (XmlNode node in customSetSomeItemsNode.ChildNodes)
                {
                    id = XmlLibrary.GetStringAttribute((XmlElement)node, "网格列");
                    if (!setSomeItemsSource.ContainsKey(id))
                    {
                        setSomeItemsSource.Add(id, node);
                    }
                    else if (!setSomeItemsCustom.ContainsKey(id))// 确保customMenus没添加重复的元素
                    {
                        setSomeItemsCustom.Add(id, node);
                    }
                }

                foreach (string key in setSomeItemsCustom.Keys)
                {
                    // For example, standard entries for columns X and Y plus a custom entry for Y
                    // give X and the MergeXmlNode result of the two Y entries.
                    setSomeItemsSource[key] = XmlLibrary.MergeXmlNode(this.Result, setSomeItemsSource[key], setSomeItemsCustom[key]);
                }

                // A new element replaces both 商品填充事件 originals, so neither side's attributes on
                // that element survive.
                XmlNode xMergedSetSomeItemsNode = this.Result.CreateNode(XmlNodeType.Element, "商品填充事件", null);
                foreach (XmlNode node in setSomeItemsSource.Values)
                {
                    xMergedSetSomeItemsNode.AppendChild(this.Result.ImportNode(node, true));
                }
                // If both sides had an empty 商品填充事件, nothing is added here. An empty one copied
                // from a single side in the branch above is still added.
                if (xMergedSetSomeItemsNode.ChildNodes.Count > 0)
                {
                    xInputAreaNode.AppendChild(xMergedSetSomeItemsNode);
                }
            }


            // 填充完商品档案部分的数据后事件元素合并算法
            XmlNode sourceSetItemsAfterGetItemInfoNode = this.StandardXml.SelectSingleNode("/Root/录入区/填充完商品档案数据");
            XmlNode customSetItemsAfterGetItemInfoNode = this.CustomXml.SelectSingleNode("/Root/录入区/填充完商品档案数据");

            // 标准版或本地化任一方为null 则将另一方添加到Result中
            if (sourceSetItemsAfterGetItemInfoNode == null || customSetItemsAfterGetItemInfoNode == null)
            {
                XmlNode destNode = sourceSetItemsAfterGetItemInfoNode == null ? customSetItemsAfterGetItemInfoNode : sourceSetItemsAfterGetItemInfoNode;
                if (destNode != null)
                {
                    xInputAreaNode.AppendChild(this.Result.ImportNode(destNode, true));
                }
            }

            // 标准版和本地化都不为null的情况下则进行算法
            if (sourceSetItemsAfterGetItemInfoNode != null && customSetItemsAfterGetItemInfoNode != null)
            {
                // 填充完商品档案数据 is not keyed. The standard element is deep-copied with its attributes,
                // and every custom child is appended after the standard children, so duplicates
                // are kept.
                XmlNode mergeNode = this.Result.ImportNode(sourceSetItemsAfterGetItemInfoNode, true);
                foreach (XmlNode node in customSetItemsAfterGetItemInfoNode.ChildNodes)
                {
                    mergeNode.AppendChild(this.Result.ImportNode(node, true));
                }

                if (mergeNode.ChildNodes.Count > 0)
                {
                    xInputAreaNode.AppendChild(mergeNode);
                }
            }

            // 填充完商品所有数据后事件元素合并算法
            XmlNode sourceSetItemsAfterGetItemInfoAllNode = this.StandardXml.SelectSingleNode("/Root/录入区/填充完商品所有数据事件");
            XmlNode customSetItemsAfterGetItemInfoAllNode = this.CustomXml.SelectSingleNode("/Root/录入区/填充完商品所有数据事件");

            // 标准版或本地化任一方为null 则将另一方添加到Result中
            if (sourceSetItemsAfterGetItemInfoAllNode == null || customSetItemsAfterGetItemInfoAllNode == null)
            {
                XmlNode destNode = sourceSetItemsAfterGetItemInfoAllNode == null ? customSetItemsAfterGetItemInfoAllNode : sourceSetItemsAfterGetItemInfoAllNode;
                if (destNode != null)
                {
                    xInputAreaNode.AppendChild(this.Result.ImportNode(destNode, true));
                }
            }

            // 标准版和本地化都不为null的情况下则进行算法
            if (sourceSetItemsAfterGetItemInfoAllNode != null && customSetItemsAfterGetItemInfoAllNode != null)
            {
                // 填充完商品所有数据事件 uses the same concatenation as 填充完商品档案数据.
                XmlNode mergeNode = this.Result.ImportNode(sourceSetItemsAfterGetItemInfoAllNode, true);
                foreach (XmlNode node in customSetItemsAfterGetItemInfoAllNode.ChildNodes)
                {
                    mergeNode.AppendChild(this.Result.ImportNode(node, true));
                }

                if (mergeNode.ChildNodes.Count > 0)
                {
                    xInputAreaNode.AppendChild(mergeNode);
                }
            }


            // 录入区 is appended only when at least one subsection was added.
            if (xInputAreaNode.ChildNodes.Count > 0)
            {
                this.Result.DocumentElement.AppendChild(xInputAreaNode);
            }
        }

        /// <summary>
        /// 合并功能区配置节点
        /// </summary>
        private void MergeFunctionAreaNode()
        {
            XmlNode sourceFunctionAreaNode = this.StandardXml.SelectSingleNode("/Root/单据功能描述区");
            XmlNode customFunctionAreaNode = this.CustomXml.SelectSingleNode("/Root/单据功能描述区");

            // 标准版或本地化任一方为null 则将另一方添加到Result中
            if (sourceFunctionAreaNode == null || customFunctionAreaNode == null)
            {
                XmlNode destNode = sourceFunctionAreaNode == null ? customFunctionAreaNode : sourceFunctionAreaNode;
                if (destNode != null)
                {
                    this.Result.DocumentElement.AppendChild(this.Result.ImportNode(destNode, true));
                }

                return;
            }


            // 标准版和本地化都不为null的情况下则进行算法
            Dictionary<string, XmlNode> functionAreaListSource = new Dictionary<string, XmlNode>();
            // Function entries are matched by Name with the same keyed merge as the other lists,
            // and the cast below requires every child to be an element.
            Dictionary<string, XmlNode> functionAreaListCustom = new Dictionary<string, XmlNode>();
            string id;
            foreach (XmlNode node in sourceFunctionAreaNode.ChildNodes)
            {
                id = XmlLibrary.GetStringAttribute((XmlElement)node, "Name");
                if (!functionAreaListSource.ContainsKey(id))
                {
                    functionAreaListSource.Add(id, node);
                }
            }
            foreach (XmlNode node in customFunctionAreaNode.ChildNodes)
            {
                id = XmlLibrary.GetStringAttribute((XmlElement)node, "Name");
                if (!functionAreaListSource.ContainsKey(id))
                {
                    functionAreaListSource.Add(id, node);
                }
                else if (!functionAreaListCustom.ContainsKey(id))// 确保customMenus没添加重复的元素
                {
                    functionAreaListCustom.Add(id, node);
                }
            }

            // A custom entry sharing a standard Name is merged with MergeXmlNode, with the
            // standard node passed first.
            foreach (string key in functionAreaListCustom.Keys)
            {
                functionAreaListSource[key] = XmlLibrary.MergeXmlNode(this.Result, functionAreaListSource[key], functionAreaListCustom[key]);
            }
            
            // The merged 单据功能描述区 is a new element without attributes, unlike SingleItem, whose
            // attributes are merged.
            XmlNode destFunctionAreaNode = this.Result.CreateNode(XmlNodeType.Element, "单据功能描述区", null);
            foreach (XmlNode node in functionAreaListSource.Values)
            {
                destFunctionAreaNode.AppendChild(this.Result.ImportNode(node, true));
            }
            // It is appended even if it ended up with no children, and it follows 录入区 in Result
            // because Merge calls MergeInputAreaNode first.
            this.Result.DocumentElement.AppendChild(destFunctionAreaNode);
        }
    }
}
