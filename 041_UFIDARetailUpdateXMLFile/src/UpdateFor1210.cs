/*
 * Brings the retail receipt template XML files under the install folder up to a newer layout by
 * adding missing entries and overwriting some display settings. UpdateForXML1210 is the entry
 * point: it logs one event and runs UpDateForRetailXML once per template file. UpDateForRetailXML
 * loads one file and walks a fixed sequence of XPath checks. Each check either appends a missing
 * element or sets attributes on an existing one, and raises a shared isUpdate flag. The document
 * is written back only when that flag is set, and any exception is logged and swallowed per file.
 * UpDateShortCut is a standalone helper that sets Name, Type and image attributes on a node the
 * caller supplies.
 */
using System;
using System.Xml;
using System.IO;

namespace UFIDA.Retail.UpdateXMLFile
{
    /// <summary>
    /// 为春节后功能修改而涉及到的XML文档升级而创建该类
    /// 调用 UpdateForXML1210()完成xml更新
    /// </summary>
    public class UpdateFor1210
    {
        /// <summary>
        /// 为春节后功能修改而涉及到的XML文档升级而创建的函数
        /// 调用 UpdateForXML1210()完成xml更新
        /// </summary>
        public static void UpdateForXML1210(string installPath)
        {
            // This call sits outside any try block, so an exception thrown while writing to the
            // event log reaches the caller, and neither template is processed.
            System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "UpdateForXML1210");
            //修改零售单模板xml，兼容U8
            UpDateForRetailXML(installPath, "单据_零售单模板.xml", "zh-CN");
            // Each file gets its own call and its own try/catch inside UpDateForRetailXML, so a
            // failure on the first template does not stop the second from being upgraded.
            UpDateForRetailXML(installPath, "单据_零售单模板_zh-TW.xml", "zh-TW");
        }
        /// <summary>
        /// Upgrades one template: it builds the path from installPath and xmlFileName, does nothing
        /// if the file is absent, and otherwise applies every check below to one in-memory
        /// XmlDocument. It saves once at the end, and only if something changed. It returns
        /// nothing, and callers get no sign of success or failure beyond the event log.
        /// </summary>
        public static void UpDateForRetailXML(string installPath, string xmlFileName, string lanType)

        {
            // The catch below covers the load, every edit and the save. An exception at any step
            // abandons all edits still held in memory, and the file on disk stays as it was unless
            // Save itself is the step that failed.
            try
            {
                // Logs the raw install path before any file access, so the event log shows which
                // folder was targeted even when the load fails.
                System.Diagnostics.EventLog.WriteEntry("UpDateXML1110", "xml升级：installpath=" + installPath);
                // Plain string concatenation with no separator handling: installPath "C:\Retail"
                // gives "C:\Retail\Data\XML\Receipt\单据_零售单模板.xml", while "C:\Retail\" gives a
                // doubled backslash before Data.
                string XMLFilePath = installPath + @"\Data\XML\Receipt\" + xmlFileName;
                //===============升级多语言单据模板xml文件，适用于所有语种修改成U8样式开始================
                if (System.IO.File.Exists(XMLFilePath))
                {
                    //加载需要修改的xml文档
                    XmlDocument objDoc = new XmlDocument();
                    // Throws on malformed XML or an unreadable file; the exception goes to the
                    // catch at the end, so that template is skipped with only a log entry.
                    objDoc.Load(XMLFilePath);
                    // Written only after a successful Load, so this entry distinguishes "file
                    // parsed" from "file missing", which produces no log line at all.
                    System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "objDoc文件读取成功！" + XMLFilePath);
                    //xml文档是否有更新
                    bool isUpdate = false;
                    // Reused by every step for both the lookup result and the newly created node.
                    // Each step assigns it before reading it, except the shortcut block, which
                    // relies on whatever the step before it left here.
                    XmlNode objElement = null;

                    //开单实体区/SingleItem/Member[@MappingName='ftinItemType']
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='ftinItemType']");
                    // Every insertion is guarded by a null lookup like this one, so running the
                    // upgrade again on an already upgraded file adds no duplicates. Matching is on
                    // the MappingName attribute only; an existing Member with different attribute
                    // values is left untouched.
                    if (objElement == null)
                    {
                        // Created with an empty namespace, so the new element matches the
                        // unprefixed "Member" name used in the XPath lookups. A second run
                        // therefore finds it and skips the insert.
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objElement).SetAttribute("IsConfig", "0");
                        ((XmlElement)objElement).SetAttribute("Order", "110");
                        ((XmlElement)objElement).SetAttribute("DataType", "int");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");
                        ((XmlElement)objElement).SetAttribute("Width", "100");
                        ((XmlElement)objElement).SetAttribute("Format", "");
                        ((XmlElement)objElement).SetAttribute("Caption", "商品类型");
                        ((XmlElement)objElement).SetAttribute("Conditions", "");
                        ((XmlElement)objElement).SetAttribute("MappingName", "ftinItemType");

                        // The container is looked up fresh in each block. If a template has no
                        // Root/开单实体区/SingleItem, this returns null, the next line throws a
                        // NullReferenceException, and the whole file is left unsaved.
                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        // AppendChild puts the new Member after all existing children. Position in
                        // the file therefore follows the order of these checks, not the Order
                        // attribute value (110 here).
                        OpenContainerNode.AppendChild(objElement);

                        // A single inserted element is enough to make the whole document be saved
                        // at the end.
                        isUpdate = true;
                    }

                    //开单实体区/SingleItem/Member[@MappingName='fchrSavingCardNO']
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrSavingCardNO']");
                    // Same pattern as above. This Member shares Order 110 with ftinItemType, and
                    // it carries Conditions "IsStoredCard" where the previous one has an empty
                    // Conditions value.
                    if (objElement == null)
                    {
                        // The attribute set written here matches the one above except for
                        // DataType, Width, Caption and Conditions, so a template consumer sees the
                        // same attribute names on every Member.
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");

                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objElement).SetAttribute("IsConfig", "0");
                        ((XmlElement)objElement).SetAttribute("Order", "110");
                        ((XmlElement)objElement).SetAttribute("DataType", "string");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");
                        ((XmlElement)objElement).SetAttribute("Width", "70");
                        ((XmlElement)objElement).SetAttribute("Format", "");
                        ((XmlElement)objElement).SetAttribute("Caption", "储值卡卡号");
                        ((XmlElement)objElement).SetAttribute("Conditions", "IsStoredCard");
                        ((XmlElement)objElement).SetAttribute("MappingName", "fchrSavingCardNO");

                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        OpenContainerNode.AppendChild(objElement);

                        isUpdate = true;
                    }

                    // Gift-token number column. It is added on the same terms as the stored-card
                    // column, with Conditions "IsGiftToken" in place of "IsStoredCard".
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrGiftTokenNO']");
                    // A null result here means only this MappingName is missing; the earlier
                    // inserts in this run have already changed the in-memory document regardless.
                    if (objElement == null)
                    {
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");

                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objElement).SetAttribute("IsConfig", "0");
                        ((XmlElement)objElement).SetAttribute("Order", "110");
                        ((XmlElement)objElement).SetAttribute("DataType", "string");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");
                        ((XmlElement)objElement).SetAttribute("Width", "70");
                        ((XmlElement)objElement).SetAttribute("Format", "");
                        ((XmlElement)objElement).SetAttribute("Caption", "非序列号礼券号");
                        ((XmlElement)objElement).SetAttribute("Conditions", "IsGiftToken");
                        ((XmlElement)objElement).SetAttribute("MappingName", "fchrGiftTokenNO");

                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        OpenContainerNode.AppendChild(objElement);

                        isUpdate = true;
                    }

                    // The first of five double-typed columns that use Order 111 and Format "M". Of
                    // the five, only this one carries Conditions "IsGiftToken".
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotApportion']");
                    if (objElement == null)
                    {
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");

                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objElement).SetAttribute("IsConfig", "0");
                        ((XmlElement)objElement).SetAttribute("Order", "111");
                        ((XmlElement)objElement).SetAttribute("DataType", "double");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");
                        ((XmlElement)objElement).SetAttribute("Width", "70");
                        ((XmlElement)objElement).SetAttribute("Format", "M");
                        ((XmlElement)objElement).SetAttribute("Caption", "已分摊金额");
                        ((XmlElement)objElement).SetAttribute("Conditions", "IsGiftToken");
                        ((XmlElement)objElement).SetAttribute("MappingName", "flotApportion");

                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        OpenContainerNode.AppendChild(objElement);

                        isUpdate = true;
                    }

                    

                    // For this Member and the three after it, Caption is set to the MappingName
                    // text itself rather than a separate label.
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotCardApportion']");
                    if (objElement == null)
                    {
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");

                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objElement).SetAttribute("IsConfig", "0");
                        ((XmlElement)objElement).SetAttribute("Order", "111");
                        ((XmlElement)objElement).SetAttribute("DataType", "double");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");
                        ((XmlElement)objElement).SetAttribute("Width", "70");
                        ((XmlElement)objElement).SetAttribute("Format", "M");
                        ((XmlElement)objElement).SetAttribute("Caption", "flotCardApportion");
                        ((XmlElement)objElement).SetAttribute("Conditions", "");
                        ((XmlElement)objElement).SetAttribute("MappingName", "flotCardApportion");

                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        OpenContainerNode.AppendChild(objElement);

                        isUpdate = true;
                    }
                    // Each of these four apportion columns is checked on its own, so a template
                    // that already has some of them gains only the ones it lacks.
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotCardDisApportion']");
                    if (objElement == null)
                    {
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");

                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objElement).SetAttribute("IsConfig", "0");
                        ((XmlElement)objElement).SetAttribute("Order", "111");
                        ((XmlElement)objElement).SetAttribute("DataType", "double");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");
                        ((XmlElement)objElement).SetAttribute("Width", "70");
                        ((XmlElement)objElement).SetAttribute("Format", "M");
                        ((XmlElement)objElement).SetAttribute("Caption", "flotCardDisApportion");
                        ((XmlElement)objElement).SetAttribute("Conditions", "");
                        ((XmlElement)objElement).SetAttribute("MappingName", "flotCardDisApportion");

                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        OpenContainerNode.AppendChild(objElement);

                        isUpdate = true;
                    }
                    // Same shape as flotCardApportion: hidden, not in the grid, and not
                    // configurable.
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotGiftApportion']");
                    if (objElement == null)
                    {
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");

                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objElement).SetAttribute("IsConfig", "0");
                        ((XmlElement)objElement).SetAttribute("Order", "111");
                        ((XmlElement)objElement).SetAttribute("DataType", "double");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");
                        ((XmlElement)objElement).SetAttribute("Width", "70");
                        ((XmlElement)objElement).SetAttribute("Format", "M");
                        ((XmlElement)objElement).SetAttribute("Caption", "flotGiftApportion");
                        ((XmlElement)objElement).SetAttribute("Conditions", "");
                        ((XmlElement)objElement).SetAttribute("MappingName", "flotGiftApportion");

                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        OpenContainerNode.AppendChild(objElement);

                        isUpdate = true;
                    }

                    // Last of the Order 111 group. After this block a fully upgraded SingleItem
                    // holds five Order 111 members.
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotGiftDisApportion']");
                    if (objElement == null)
                    {
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");

                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objElement).SetAttribute("IsConfig", "0");
                        ((XmlElement)objElement).SetAttribute("Order", "111");
                        ((XmlElement)objElement).SetAttribute("DataType", "double");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");
                        ((XmlElement)objElement).SetAttribute("Width", "70");
                        ((XmlElement)objElement).SetAttribute("Format", "M");
                        ((XmlElement)objElement).SetAttribute("Caption", "flotGiftDisApportion");
                        ((XmlElement)objElement).SetAttribute("Conditions", "");
                        ((XmlElement)objElement).SetAttribute("MappingName", "flotGiftDisApportion");

                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        OpenContainerNode.AppendChild(objElement);

                        isUpdate = true;
                    }
                    
                    //可用量
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotUseQuantity']");
                    // Stock-quantity column. Unlike the other Members added here, it is written
                    // with IsConfig "1", Order 71 and Format "Q".
                    if (objElement == null)
                    {
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");

                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");

                        //可用量须可配置，否则“最下面的商品信息录入区”里看不到可用量控件
                        ((XmlElement)objElement).SetAttribute("IsConfig", "1");

                        ((XmlElement)objElement).SetAttribute("Order", "71");
                        ((XmlElement)objElement).SetAttribute("DataType", "double");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");

                        //避免可用量列太小
                        ((XmlElement)objElement).SetAttribute("Width", "100");
                        ((XmlElement)objElement).SetAttribute("Format", "Q");
                        ((XmlElement)objElement).SetAttribute("Caption", "可用量");
                        ((XmlElement)objElement).SetAttribute("Conditions", "");
                        ((XmlElement)objElement).SetAttribute("MappingName", "flotUseQuantity");

                        // The column is appended even though its Order, 71, is lower than the
                        // Order 110 and 111 members that may already sit before it in the file.
                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        OpenContainerNode.AppendChild(objElement);

                        isUpdate = true;
                    }


                    //现做现卖
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fbitInstantSale']");
                    // The DataType "bool" Member added here is paired with a 商品填充事件 列 entry of 类型
                    // "b" in the next step. The fintBackRule pair below uses int with "i", and the
                    // string columns use "s".
                    if (objElement == null)
                    {
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");

                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objElement).SetAttribute("IsConfig", "0");
                        ((XmlElement)objElement).SetAttribute("Order", "71");
                        ((XmlElement)objElement).SetAttribute("DataType", "bool");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");
                        ((XmlElement)objElement).SetAttribute("Width", "100");
                        ((XmlElement)objElement).SetAttribute("Format", "");
                        ((XmlElement)objElement).SetAttribute("Caption", "是否现做现卖");
                        ((XmlElement)objElement).SetAttribute("Conditions", "");
                        ((XmlElement)objElement).SetAttribute("MappingName", "fbitInstantSale");

                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        OpenContainerNode.AppendChild(objElement);

                        isUpdate = true;
                    }
                    // Second half of the instant-sale change. The fill-event column is checked
                    // separately from the Member, so a template that has one but not the other
                    // gains only the missing half.
                    objElement = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fbitInstantSale']");
                    if (objElement == null)
                    {
                        // The 网格列 and 节点名称 values are both set to the column name here. Later
                        // entries such as fchraddcode and fchrBarcode use a different 节点名称.
                        XmlNode objNewNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)objNewNode).SetAttribute("网格列", "fbitInstantSale");
                        ((XmlElement)objNewNode).SetAttribute("节点名称", "fbitInstantSale");
                        ((XmlElement)objNewNode).SetAttribute("类型", "b");
                        // objElement is reassigned to the 商品填充事件 container. This is the node the
                        // shortcut block below uses through OwnerDocument.
                        objElement = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        // A missing Root/录入区/商品填充事件 makes this throw, and the whole file goes
                        // unsaved, including the Members already added above.
                        objElement.AppendChild(objNewNode);
                        isUpdate = true;
                    }

                    //加减件shortcut 键
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='AddQuantityOne']") == null)
                    {
                        // If Root/单据功能描述区 does not exist, PNode is null and the AppendChild calls
                        // below throw, which abandons the file.
                        XmlNode PNode = objDoc.SelectSingleNode("Root/单据功能描述区");
                        // The function key is fully built, including its 执行功能 child, before being
                        // attached to PNode.
                        XmlNode objNewNode = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)objNewNode).SetAttribute("Name", "AddQuantityOne");
                        ((XmlElement)objNewNode).SetAttribute("Ctrl", "");
                        ((XmlElement)objNewNode).SetAttribute("Alt", "");
                        ((XmlElement)objNewNode).SetAttribute("KeyText", "");
                        ((XmlElement)objNewNode).SetAttribute("Key", "");
                        ((XmlElement)objNewNode).SetAttribute("Text", "+");
                        ((XmlElement)objNewNode).SetAttribute("Icon", "");
                        ((XmlElement)objNewNode).SetAttribute("Conditions", "");
                        ((XmlElement)objNewNode).SetAttribute("IsDisplay", "True");
                        ((XmlElement)objNewNode).SetAttribute("Type", "5");
                        ((XmlElement)objNewNode).SetAttribute("image", "");
                        // objElement is never null here: it holds either the 列 found at the
                        // previous lookup or the 商品填充事件 container. Its OwnerDocument is therefore
                        // objDoc, so the child belongs to the same document as its parent.
                        XmlElement objGNNode = objElement.OwnerDocument.CreateElement("执行功能");
                        ((XmlElement)objGNNode).SetAttribute("名称", "AddQuantityOne");
                        ((XmlElement)objGNNode).SetAttribute("内部命令", "True");
                        // Each 功能键 gets exactly one 执行功能 child whose 名称 repeats the key's Name and
                        // whose 内部命令 is "True".
                        objNewNode.AppendChild(objGNNode);
                        // The plus key is appended before the minus key, so in the file
                        // AddQuantityOne always comes directly before SubtractQuantityOne when
                        // both are added here.
                        PNode.AppendChild(objNewNode);

                        // SubtractQuantityOne is never looked up on its own. It is added only in
                        // the same step as AddQuantityOne, so a template that already has
                        // AddQuantityOne but lacks SubtractQuantityOne is left without it.
                        objNewNode = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)objNewNode).SetAttribute("Name", "SubtractQuantityOne");
                        ((XmlElement)objNewNode).SetAttribute("Ctrl", "");
                        ((XmlElement)objNewNode).SetAttribute("Alt", "");
                        ((XmlElement)objNewNode).SetAttribute("KeyText", "");
                        ((XmlElement)objNewNode).SetAttribute("Key", "");
                        ((XmlElement)objNewNode).SetAttribute("Text", "-");
                        ((XmlElement)objNewNode).SetAttribute("Icon", "");
                        ((XmlElement)objNewNode).SetAttribute("Conditions", "");
                        ((XmlElement)objNewNode).SetAttribute("IsDisplay", "True");
                        ((XmlElement)objNewNode).SetAttribute("Type", "5");
                        ((XmlElement)objNewNode).SetAttribute("image", "");
                        // Reuses objGNNode for the second key. The first child is already
                        // attached, so reassigning the variable does not affect it.
                        objGNNode = objElement.OwnerDocument.CreateElement("执行功能");
                        ((XmlElement)objGNNode).SetAttribute("名称", "SubtractQuantityOne");
                        ((XmlElement)objGNNode).SetAttribute("内部命令", "True");
                        objNewNode.AppendChild(objGNNode);
                        // Both keys use Type "5" and empty Key and KeyText values, and they differ
                        // only in Name and in the Text shown ("+" and "-").
                        PNode.AppendChild(objNewNode);
                        // Set once for the pair of keys, since both are added together or not at
                        // all.
                        isUpdate = true;
                    }
                    //礼券校验
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fintBackRule']");
                    // Gift-token check column: an int Member paired below with a fill-event column
                    // of 类型 "i".
                    if (objElement == null)
                    {
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");

                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objElement).SetAttribute("IsConfig", "0");
                        ((XmlElement)objElement).SetAttribute("Order", "71");
                        ((XmlElement)objElement).SetAttribute("DataType", "int");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");
                        ((XmlElement)objElement).SetAttribute("Width", "100");
                        ((XmlElement)objElement).SetAttribute("Format", "");
                        ((XmlElement)objElement).SetAttribute("Caption", "校验礼券号码");
                        ((XmlElement)objElement).SetAttribute("Conditions", "");
                        ((XmlElement)objElement).SetAttribute("MappingName", "fintBackRule");

                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        OpenContainerNode.AppendChild(objElement);

                        isUpdate = true;
                    }
                    // Checked independently of the Member above, so existing templates that
                    // already have one of the two still gain the other.
                    objElement = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fintBackRule']");
                    if (objElement == null)
                    {
                        XmlNode objNewNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)objNewNode).SetAttribute("网格列", "fintBackRule");
                        ((XmlElement)objNewNode).SetAttribute("节点名称", "fintBackRule");
                        ((XmlElement)objNewNode).SetAttribute("类型", "i");
                        // Same container lookup as the earlier fill-event steps; if it is absent
                        // this step throws and the file is not saved.
                        objElement = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        objElement.AppendChild(objNewNode);
                        isUpdate = true;
                    }

                    //扫描的条码
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrBarcodeScanned']");
                    // Scanned-barcode column. As a string Member it is paired below with a 列 of 类型
                    // "s".
                    if (objElement == null)
                    {
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");

                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objElement).SetAttribute("IsConfig", "0");
                        ((XmlElement)objElement).SetAttribute("Order", "71");
                        ((XmlElement)objElement).SetAttribute("DataType", "string");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");
                        ((XmlElement)objElement).SetAttribute("Width", "100");
                        ((XmlElement)objElement).SetAttribute("Format", "");
                        ((XmlElement)objElement).SetAttribute("Caption", "扫描的条码");
                        ((XmlElement)objElement).SetAttribute("Conditions", "");
                        ((XmlElement)objElement).SetAttribute("MappingName", "fchrBarcodeScanned");

                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        OpenContainerNode.AppendChild(objElement);

                        isUpdate = true;
                    }
                    // Fill-event entry for the scanned barcode, added with both 网格列 and 节点名称 set
                    // to fchrBarcodeScanned.
                    objElement = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fchrBarcodeScanned']");
                    if (objElement == null)
                    {
                        XmlNode objNewNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)objNewNode).SetAttribute("网格列", "fchrBarcodeScanned");
                        ((XmlElement)objNewNode).SetAttribute("节点名称", "fchrBarcodeScanned");
                        ((XmlElement)objNewNode).SetAttribute("类型", "s");
                        objElement = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        objElement.AppendChild(objNewNode);
                        isUpdate = true;
                    }
                    // Only a fill-event 列 is added for fchraddcode; no Member with that
                    // MappingName is created in this method. Its 节点名称 is "助记码" rather than the
                    // column name.
                    objElement = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fchraddcode']");
                    if (objElement == null)
                    {
                        // Unlike most fill-event entries here, the 节点名称 set on this node differs
                        // from its 网格列 value.
                        XmlNode objNewNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)objNewNode).SetAttribute("网格列", "fchraddcode");
                        ((XmlElement)objNewNode).SetAttribute("节点名称", "助记码");
                        ((XmlElement)objNewNode).SetAttribute("类型", "s");
                        objElement = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        objElement.AppendChild(objNewNode);
                        isUpdate = true;
                    }

                    // DRP串货码
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrDRPECOrderDetailID']");
                    // Member and fill-event column for fchrDRPECOrderDetailID, both string typed,
                    // with Caption equal to the MappingName.
                    if (objElement == null)
                    {
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");

                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objElement).SetAttribute("IsConfig", "0");
                        ((XmlElement)objElement).SetAttribute("Order", "71");
                        ((XmlElement)objElement).SetAttribute("DataType", "string");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");
                        ((XmlElement)objElement).SetAttribute("Width", "100");
                        ((XmlElement)objElement).SetAttribute("Format", "");
                        ((XmlElement)objElement).SetAttribute("Caption", "fchrDRPECOrderDetailID");
                        ((XmlElement)objElement).SetAttribute("Conditions", "");
                        ((XmlElement)objElement).SetAttribute("MappingName", "fchrDRPECOrderDetailID");

                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        OpenContainerNode.AppendChild(objElement);

                        isUpdate = true;
                    }
                    // Companion fill-event column, checked on its own like the other pairs.
                    objElement = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fchrDRPECOrderDetailID']");
                    if (objElement == null)
                    {
                        XmlNode objNewNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)objNewNode).SetAttribute("网格列", "fchrDRPECOrderDetailID");
                        ((XmlElement)objNewNode).SetAttribute("节点名称", "fchrDRPECOrderDetailID");
                        ((XmlElement)objNewNode).SetAttribute("类型", "s");
                        objElement = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        objElement.AppendChild(objNewNode);
                        isUpdate = true;
                    }

                    //条码
                    objElement = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrBarcode']");
                    // Barcode column, Order 71, string typed; added only when no Member with
                    // MappingName fchrBarcode exists.
                    if (objElement == null)
                    {
                        objElement = objDoc.CreateNode(XmlNodeType.Element, "Member", "");

                        ((XmlElement)objElement).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objElement).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objElement).SetAttribute("IsConfig", "0");
                        ((XmlElement)objElement).SetAttribute("Order", "71");
                        ((XmlElement)objElement).SetAttribute("DataType", "string");
                        ((XmlElement)objElement).SetAttribute("Align", "Right");
                        ((XmlElement)objElement).SetAttribute("Width", "100");
                        ((XmlElement)objElement).SetAttribute("Format", "");
                        ((XmlElement)objElement).SetAttribute("Caption", "条码");
                        ((XmlElement)objElement).SetAttribute("Conditions", "");
                        ((XmlElement)objElement).SetAttribute("MappingName", "fchrBarcode");

                        XmlNode OpenContainerNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        OpenContainerNode.AppendChild(objElement);

                        isUpdate = true;
                    }
                    // Its 节点名称 is "条码", the same text as the Caption of the fchrBarcode Member
                    // above.
                    objElement = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fchrBarcode']");
                    if (objElement == null)
                    {
                        XmlNode objNewNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)objNewNode).SetAttribute("网格列", "fchrBarcode");
                        ((XmlElement)objNewNode).SetAttribute("节点名称", "条码");
                        ((XmlElement)objNewNode).SetAttribute("类型", "s");
                        objElement = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        objElement.AppendChild(objNewNode);
                        isUpdate = true;
                    }

                    // From here on the logic is reversed: existing nodes are overwritten and
                    // missing ones are ignored. Nothing is created in this part.
                    objElement = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='ResumeReceipt']");
                    // The image attribute is cleared whenever the key exists, even if it is
                    // already empty.
                    if (objElement != null)
                    {
                        ((XmlElement)objElement).SetAttribute("image", "");
                        // Because this flag is set whenever the node merely exists, any template
                        // containing one of these keys or settings nodes is saved again on every
                        // run, even when no value actually changes.
                        isUpdate = true;
                    }
                    objElement = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='RepairReceipt']");
                    if (objElement != null)
                    {
                        ((XmlElement)objElement).SetAttribute("image", "");
                        isUpdate = true;
                    }
                    objElement = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='OpenCashDrawer']");
                    if (objElement != null)
                    {
                        ((XmlElement)objElement).SetAttribute("image", "");
                        isUpdate = true;
                    }
                    objElement = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='VIPDiscount']");
                    if (objElement != null)
                    {
                        ((XmlElement)objElement).SetAttribute("image", "");
                        isUpdate = true;
                    }
                    objElement = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='PrintOnOff']");
                    if (objElement != null)
                    {
                        ((XmlElement)objElement).SetAttribute("image", "");
                        isUpdate = true;
                    }
                    objElement = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='KeyBoard']");
                    if (objElement != null)
                    {
                        ((XmlElement)objElement).SetAttribute("image", "");
                        isUpdate = true;
                    }
                    // SelectionBackColor is written as an "R,G,B" string. The value is set
                    // unconditionally whenever Root/网格颜色控制 exists.
                    objElement = objDoc.SelectSingleNode("Root/网格颜色控制");
                    if (objElement != null)
                    {
                        ((XmlElement)objElement).SetAttribute("SelectionBackColor", "255,255,255");
                        isUpdate = true;
                    }
                    // Overwrites the grid header font with size 12, family 宋体 and style Bold,
                    // discarding whatever values the template had.
                    objElement = objDoc.SelectSingleNode("Root/字体控制/网格标题行字体");
                    if (objElement != null)
                    {
                        ((XmlElement)objElement).SetAttribute("FontSize", "12");
                        ((XmlElement)objElement).SetAttribute("FontFamily", "宋体");
                        ((XmlElement)objElement).SetAttribute("FontStyle", "Bold");
                        isUpdate = true;
                    }
                    // SelectSingleNode returns only the first matching Button, so when ItemLevel
                    // holds several Button elements only the first one is resized to 94 by 50.
                    objElement = objDoc.SelectSingleNode("Root/ItemPicker/ItemLevel/Button");
                    if (objElement != null)
                    {
                        ((XmlElement)objElement).SetAttribute("Width", "94");
                        ((XmlElement)objElement).SetAttribute("Height", "50");
                        ((XmlElement)objElement).SetAttribute("FontFamily", "宋体");
                        ((XmlElement)objElement).SetAttribute("FontStyle", "Bold");
                        isUpdate = true;
                    }
                    objElement = objDoc.SelectSingleNode("Root/ItemPicker/ItemType/Button");
                    if (objElement != null)
                    {
                        ((XmlElement)objElement).SetAttribute("Width", "94");
                        ((XmlElement)objElement).SetAttribute("Height", "50");
                        ((XmlElement)objElement).SetAttribute("FontFamily", "宋体");
                        ((XmlElement)objElement).SetAttribute("FontStyle", "Bold");
                        isUpdate = true;
                    }
                    // Same sizing as the other picker buttons, plus a TopMargin of "2" that only
                    // the Item button receives.
                    objElement = objDoc.SelectSingleNode("Root/ItemPicker/Item/Button");
                    if (objElement != null)
                    {
                        ((XmlElement)objElement).SetAttribute("Width", "94");
                        ((XmlElement)objElement).SetAttribute("Height", "50");
                        ((XmlElement)objElement).SetAttribute("FontFamily", "宋体");
                        ((XmlElement)objElement).SetAttribute("FontStyle", "Bold");
                        ((XmlElement)objElement).SetAttribute("TopMargin", "2");
                        isUpdate = true;
                    }

                    // Logged on every run, whether or not anything changed, so the event log shows
                    // why a save did or did not follow.
                    System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "xml升级：isUpdate=" + isUpdate);
                    //保存新的模板xml文档 
                    if (isUpdate == true)
                    {
                        // Written just before Save, so a missing follow-up entry or an exception
                        // entry after it points to the save step.
                        System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "xml升级：修改后的objDoc准备保存");

                        // Overwrites the source file in place, with no backup copy. A failure
                        // during the write goes to the catch below.
                        objDoc.Save(XMLFilePath);
                    }
                    // Drops the reference on the success path only; on an exception the local
                    // simply goes out of scope.
                    objDoc = null;
                }
                //===============升级多语言单据模板xml文件，适用于所有语种修改成U8样式结束================
            }
            catch (Exception ex)
            {
                // Only the message is logged, with no stack trace and no file name. The caller
                // cannot tell that this template failed, since the exception is not rethrown.
                System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "xml升级：异常：" + ex.Message);

            }
        }

        /// <summary>
        /// 修改：新增键盘shortcut
        /// </summary>
        /// <param name="name"></param>
        /// <param name="Type"></param>
        /// <param name="image"></param>
        public static void UpDateShortCut(XmlDocument objDoc, ref XmlNode objNode, string name, string Type, string image)
        {
            // Attributes are created through objDoc, so objNode must belong to that same document
            // for the Append calls below to accept them.
            System.Xml.XmlAttribute atrName = objDoc.CreateAttribute("Name");
            atrName.Value = name;
            // XmlAttributeCollection.Append removes any existing attribute with the same name
            // before adding the new one, so calling this on a node that already has a Name
            // replaces it instead of duplicating it.
            objNode.Attributes.Append(atrName);

            // Type is taken as a string and stored unchanged; the caller supplies values such as
            // the "5" used for function keys above.
            System.Xml.XmlAttribute atrType = objDoc.CreateAttribute("Type");
            atrType.Value = Type;
            objNode.Attributes.Append(atrType);

            // objNode must be an element, because Attributes is null for other node kinds and the
            // Append call would then throw.
            System.Xml.XmlAttribute atrImage = objDoc.CreateAttribute("image");
            atrImage.Value = image;
            objNode.Attributes.Append(atrImage);
        }
    }
}
