/*
 * Upgrades the receipt-template XML files of a retail install in place. For each of two template
 * files it loads the document, adds any missing field, fill-event and function-key nodes, changes
 * attributes on some existing keys, and writes the file back. UpdateForXML1300 is the entry point
 * and calls UpDateForRetailXML once per file; the two calls share nothing but the install path.
 * Each addition is guarded by an XPath lookup on a name or mapping attribute, so a second run
 * finds those nodes and adds no duplicates. All edits stay in memory until one Save at the end,
 * and any exception is logged to the Windows event log, skipping that Save. UpDateShortCut is a
 * separate helper that appends Name, Type and image attributes to a node it is given.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Xml;

namespace UFIDA.Retail.UpdateXMLFile
{
    /// <summary>
    /// Holds only static methods and no fields, so each call works only on the XmlDocument it loads
    /// or is handed.
    /// </summary>
    public class UpdateFor1300
    {
        /// <summary>
        /// 1300的XMl的升级方法
        /// </summary>
        /// <param name="installPath"></param>
        public static void UpdateForXML1300(string installPath)
        {  
            // This log call sits outside any try block. If writing to the event log throws here,
            // the exception reaches the caller and neither file is processed. The later log calls
            // inside UpDateForRetailXML are covered by its catch.
            EventLog.WriteEntry("xmlUpDateXML", "UpdateForXML1300");
            // The two files are upgraded one after the other. UpDateForRetailXML catches its own
            // exceptions and returns normally, so a failure on the zh-CN file does not stop the
            // zh-TW call below.
            UpDateForRetailXML(installPath, "单据_零售单模板.xml", "zh-CN");
            // The zh-TW template receives the same captions, keys and attribute values as the
            // zh-CN one, because every value written below is a fixed literal.
            UpDateForRetailXML(installPath, "单据_零售单模板_zh-TW.xml", "zh-TW");           

        }
        /// <summary>
        /// Loads one template from installPath\Data\XML\Receipt, applies a fixed list of node
        /// additions and attribute changes in order, and saves the result over the same path. All
        /// steps run top to bottom against one in-memory XmlDocument. Some later steps depend on
        /// the nde variable left by earlier ones (see the function-key blocks), so reordering steps
        /// needs care. The method returns nothing and throws nothing raised inside the try; success
        /// or failure shows only in the event log and in whether the file changed.
        /// </summary>
        public static void UpDateForRetailXML(string installPath, string xmlFileName, string lanType)
        {
            // Everything, including the load and the save, is inside this try. A missing parent
            // node, malformed XML or a failed write all end in the catch below, and an error
            // before the save leaves the file on disk as it was.
            try
            {
                // This is written before the existence check, so it appears in the event log even
                // when the template file is missing.
                EventLog.WriteEntry("UpDateXML1300", "新的xml升级开始：installpath=" + installPath);
                // The path is built by plain string concatenation. For example, installPath
                // C:\Retail with 单据_零售单模板.xml gives C:\Retail\Data\XML\Receipt\单据_零售单模板.xml. A
                // null installPath concatenates as an empty string, so the path then starts with
                // the backslash.
                string filePath = installPath + @"\Data\XML\Receipt\" + xmlFileName;
                // A missing file is not an error. The method skips all work, and the event log
                // holds only the start message.
                if (File.Exists(filePath))
                {
                    XmlDocument objDoc = new XmlDocument();
                    // Load parses the whole file into memory. Malformed XML throws XmlException,
                    // which the catch logs without touching the file.
                    objDoc.Load(filePath);
                    EventLog.WriteEntry("xmlUpDateXML", "objDoc文件读取成功！" + filePath);

                    // Every step that changes the document sets this flag, and it is checked once
                    // at the end to decide whether to save. The GetVipPoints step sets it in both
                    // of its branches, so once execution passes that step the flag is always true
                    // and the file is always rewritten.
                    bool IsUpdate = false;

                    // The XPath walks Root, then 开单实体区, then SingleItem, and picks the Member
                    // whose MappingName attribute equals flotQuantityInTime. Only a null result
                    // triggers the add, so running the upgrade twice adds this member once.
                    XmlNode nde = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotQuantityInTime']");
                    if (nde == null)
                    {
                        // CreateNode with an empty namespace URI makes an element in no namespace,
                        // which the unprefixed XPath above will match on the next run. The new
                        // member is hidden and kept out of the grid and config, because IsDisplay,
                        // IsInGrid and IsConfig are all "0". Its Caption is just the mapping name.
                        nde = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)nde).SetAttribute("IsDisplay", "0");
                        ((XmlElement)nde).SetAttribute("IsInGrid", "0");
                        ((XmlElement)nde).SetAttribute("IsConfig", "0");
                        ((XmlElement)nde).SetAttribute("Order", "71");
                        ((XmlElement)nde).SetAttribute("DataType", "string");
                        ((XmlElement)nde).SetAttribute("Align", "Right");
                        ((XmlElement)nde).SetAttribute("Width", "100");
                        ((XmlElement)nde).SetAttribute("Format", "");
                        ((XmlElement)nde).SetAttribute("Caption", "flotQuantityInTime");
                        ((XmlElement)nde).SetAttribute("Conditions", "");
                        ((XmlElement)nde).SetAttribute("MappingName", "flotQuantityInTime");
                        // The parent has to be looked up here because the test above returned
                        // null. If a template has no SingleItem, this returns null and the
                        // AppendChild below throws NullReferenceException. The catch then skips
                        // the save for the whole file, discarding the changes already made in
                        // memory.
                        XmlNode nodeSubsection = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        nodeSubsection.AppendChild(nde);
                        // Appending places the member after all existing children of SingleItem.
                        // Its position does not depend on its Order value, and several members
                        // added in this method share Order "71".
                        IsUpdate = true;
                    }
                    // Same pattern for flotECMoneySum: look it up by MappingName and add a hidden
                    // Member only if none exists. The lookup reuses nde, overwriting the node
                    // found by the previous step.
                    nde = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotECMoneySum']");
                    if (nde == null)
                    {
                        nde = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)nde).SetAttribute("IsDisplay", "0");
                        ((XmlElement)nde).SetAttribute("IsInGrid", "0");
                        ((XmlElement)nde).SetAttribute("IsConfig", "0");
                        ((XmlElement)nde).SetAttribute("Order", "71");
                        ((XmlElement)nde).SetAttribute("DataType", "string");
                        ((XmlElement)nde).SetAttribute("Align", "Right");
                        ((XmlElement)nde).SetAttribute("Width", "100");
                        ((XmlElement)nde).SetAttribute("Format", "");
                        ((XmlElement)nde).SetAttribute("Caption", "flotECMoneySum");
                        ((XmlElement)nde).SetAttribute("Conditions", "");
                        ((XmlElement)nde).SetAttribute("MappingName", "flotECMoneySum");
                        XmlNode nodeSubsection = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        nodeSubsection.AppendChild(nde);
                        IsUpdate = true;
                    }

                    // This is a second kind of entry: a 列 element under Root/录入区/商品填充事件, keyed by
                    // its 网格列 attribute rather than by MappingName. It is checked separately from
                    // the SingleItem member, so a template that already has one of the two still
                    // gets the other.
                    nde = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='flotECMoneySum']");
                    if (nde == null)
                    {
                        // 网格列 and 节点名称 are both set to the same mapping name. In this file the 类型
                        // letter follows the Member's DataType: flotECMoneySum and fintSaleType
                        // are declared string and get "s", while floatSaleTax, flotBarcodeMoney
                        // and flotBarcodeQuantity are declared double and get "f".
                        // flotQuantityInTime, flotVipPrice and fbitIsPrint get a Member entry
                        // only.
                        XmlNode newnode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)newnode).SetAttribute("网格列", "flotECMoneySum");
                        ((XmlElement)newnode).SetAttribute("节点名称", "flotECMoneySum");
                        ((XmlElement)newnode).SetAttribute("类型", "s");
                        // Here nde is reassigned to the 商品填充事件 parent. After this block nde holds
                        // either the 列 that was found or that parent, never the new 列. If the
                        // parent is missing, nde is null, the AppendChild throws, and control goes
                        // to the catch.
                        nde = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        nde.AppendChild(newnode);
                        IsUpdate = true;
                    }
                    //为线下散货处理增加节点信息
                    nde = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotBarcodeMoney']");
                    // This starts the pair flotBarcodeMoney and flotBarcodeQuantity. Unlike the
                    // two members above, they are declared double and carry Chinese captions
                    // instead of their mapping names.
                    if (nde == null)
                    {
                        nde = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)nde).SetAttribute("IsDisplay", "0");
                        ((XmlElement)nde).SetAttribute("IsInGrid", "0");
                        ((XmlElement)nde).SetAttribute("IsConfig", "0");
                        ((XmlElement)nde).SetAttribute("Order", "71");
                        ((XmlElement)nde).SetAttribute("DataType", "double");
                        ((XmlElement)nde).SetAttribute("Align", "Right");
                        ((XmlElement)nde).SetAttribute("Width", "100");
                        ((XmlElement)nde).SetAttribute("Format", "");
                        ((XmlElement)nde).SetAttribute("Caption", "散货金额");
                        ((XmlElement)nde).SetAttribute("Conditions", "");
                        ((XmlElement)nde).SetAttribute("MappingName", "flotBarcodeMoney");
                        XmlNode nodeSubsection = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        nodeSubsection.AppendChild(nde);
                        IsUpdate = true;
                    }

                    nde = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotBarcodeQuantity']");
                    if (nde == null)
                    {
                        nde = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)nde).SetAttribute("IsDisplay", "0");
                        ((XmlElement)nde).SetAttribute("IsInGrid", "0");
                        ((XmlElement)nde).SetAttribute("IsConfig", "0");
                        ((XmlElement)nde).SetAttribute("Order", "71");
                        ((XmlElement)nde).SetAttribute("DataType", "double");
                        ((XmlElement)nde).SetAttribute("Align", "Right");
                        ((XmlElement)nde).SetAttribute("Width", "100");
                        ((XmlElement)nde).SetAttribute("Format", "");
                        ((XmlElement)nde).SetAttribute("Caption", "散货数量");
                        ((XmlElement)nde).SetAttribute("Conditions", "");
                        ((XmlElement)nde).SetAttribute("MappingName", "flotBarcodeQuantity");
                        XmlNode nodeSubsection = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        nodeSubsection.AppendChild(nde);
                        IsUpdate = true;
                    }
                    
                    // The MappingName inside this XPath must equal, character for character, the
                    // one set on the new element below. If the two ever differ, every run misses
                    // the member and appends another copy.
                    nde = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='floatSaleTax']");
                    if (nde == null)
                    {
                        nde = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)nde).SetAttribute("IsDisplay", "0");
                        ((XmlElement)nde).SetAttribute("IsInGrid", "0");
                        ((XmlElement)nde).SetAttribute("IsConfig", "0");
                        ((XmlElement)nde).SetAttribute("Order", "71");
                        ((XmlElement)nde).SetAttribute("DataType", "double");
                        ((XmlElement)nde).SetAttribute("Align", "Right");
                        ((XmlElement)nde).SetAttribute("Width", "100");
                        ((XmlElement)nde).SetAttribute("Format", "");
                        ((XmlElement)nde).SetAttribute("Caption", "销项税率");
                        ((XmlElement)nde).SetAttribute("Conditions", "");
                        ((XmlElement)nde).SetAttribute("MappingName", "floatSaleTax");                        
                        XmlNode nodeSubsection = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        nodeSubsection.AppendChild(nde);
                        IsUpdate = true;
                    }

                    // The 列 entries here and below do not depend on whether the matching Member
                    // was just added or already existed. Each has its own existence check keyed by
                    // 网格列.
                    nde = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='floatSaleTax']");
                    if (nde == null)
                    {
                        XmlNode newnode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)newnode).SetAttribute("网格列", "floatSaleTax");
                        ((XmlElement)newnode).SetAttribute("节点名称", "floatSaleTax");
                        ((XmlElement)newnode).SetAttribute("类型", "f");
                        nde = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        nde.AppendChild(newnode);
                        IsUpdate = true;
                    }
                    
                    // In a template that lacks all of them, the 列 entries end up in append order:
                    // flotECMoneySum, then floatSaleTax, flotBarcodeMoney, flotBarcodeQuantity,
                    // and later fintSaleType.
                    nde = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='flotBarcodeMoney']");
                    if (nde == null)
                    {
                        XmlNode newnode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)newnode).SetAttribute("网格列", "flotBarcodeMoney");
                        ((XmlElement)newnode).SetAttribute("节点名称", "flotBarcodeMoney");
                        ((XmlElement)newnode).SetAttribute("类型", "f");
                        nde = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        nde.AppendChild(newnode);
                        IsUpdate = true;
                    }
                    nde = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='flotBarcodeQuantity']");
                    if (nde == null)
                    {
                        XmlNode newnode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)newnode).SetAttribute("网格列", "flotBarcodeQuantity");
                        ((XmlElement)newnode).SetAttribute("节点名称", "flotBarcodeQuantity");
                        ((XmlElement)newnode).SetAttribute("类型", "f");
                        nde = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        nde.AppendChild(newnode);
                        IsUpdate = true;
                    }

                    //增加会员价
                    nde = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotVipPrice']");
                    // The member-price field uses the same hidden-member layout as the earlier
                    // ones, with DataType double and Order "71".
                    if (nde == null)
                    {
                        nde = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)nde).SetAttribute("IsDisplay", "0");
                        ((XmlElement)nde).SetAttribute("IsInGrid", "0");
                        ((XmlElement)nde).SetAttribute("IsConfig", "0");
                        ((XmlElement)nde).SetAttribute("Order", "71");
                        ((XmlElement)nde).SetAttribute("DataType", "double");
                        ((XmlElement)nde).SetAttribute("Align", "Right");
                        ((XmlElement)nde).SetAttribute("Width", "100");
                        ((XmlElement)nde).SetAttribute("Format", "");
                        ((XmlElement)nde).SetAttribute("Caption", "会员价");
                        ((XmlElement)nde).SetAttribute("Conditions", "");
                        ((XmlElement)nde).SetAttribute("MappingName", "flotVipPrice");
                        XmlNode nodeSubsection = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        nodeSubsection.AppendChild(nde);
                        IsUpdate = true;
                    }
                    //增加计数计重标志
                    nde = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fintSaleType']");
                    // This member differs from those above: Order "110", Width "70" and DataType
                    // string.
                    if (nde == null)
                    {
                        nde = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)nde).SetAttribute("IsDisplay", "0");
                        ((XmlElement)nde).SetAttribute("IsInGrid", "0");
                        ((XmlElement)nde).SetAttribute("IsConfig", "0");
                        ((XmlElement)nde).SetAttribute("Order", "110");
                        ((XmlElement)nde).SetAttribute("DataType", "string");
                        ((XmlElement)nde).SetAttribute("Align", "Right");
                        ((XmlElement)nde).SetAttribute("Width", "70");
                        ((XmlElement)nde).SetAttribute("Format", "");
                        ((XmlElement)nde).SetAttribute("Caption", "计数或计重");
                        ((XmlElement)nde).SetAttribute("Conditions", "");
                        ((XmlElement)nde).SetAttribute("MappingName", "fintSaleType");
                        XmlNode nodeSubsection = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        nodeSubsection.AppendChild(nde);
                        IsUpdate = true;
                    }
                    //增加小票已打印标识
                    nde = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fbitIsPrint']");
                    // This is the only member declared bool here. By value, its Order "115" comes
                    // after fintSaleType's "110".
                    if (nde == null)
                    {
                        nde = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)nde).SetAttribute("IsDisplay", "0");
                        ((XmlElement)nde).SetAttribute("IsInGrid", "0");
                        ((XmlElement)nde).SetAttribute("IsConfig", "0");
                        ((XmlElement)nde).SetAttribute("Order", "115");
                        ((XmlElement)nde).SetAttribute("DataType", "bool");
                        ((XmlElement)nde).SetAttribute("Align", "Right");
                        ((XmlElement)nde).SetAttribute("Width", "70");
                        ((XmlElement)nde).SetAttribute("Format", "");
                        ((XmlElement)nde).SetAttribute("Caption", "是否已打印");
                        ((XmlElement)nde).SetAttribute("Conditions", "");
                        ((XmlElement)nde).SetAttribute("MappingName", "fbitIsPrint");
                        XmlNode nodeSubsection = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        nodeSubsection.AppendChild(nde);
                        IsUpdate = true;
                    }                    
                    //增加计数计重的，商品填字段功能
                    nde = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fintSaleType']");
                    // Whenever control continues past this block, nde is non-null. Either the
                    // existing 列 was found, or nde was set to the 商品填充事件 parent; a null parent
                    // would already have thrown at the AppendChild. The function-key blocks below
                    // rely on this because they call nde.OwnerDocument.
                    if (nde == null)
                    {
                        XmlNode newnode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)newnode).SetAttribute("网格列", "fintSaleType");
                        ((XmlElement)newnode).SetAttribute("节点名称", "fintSaleType");
                        ((XmlElement)newnode).SetAttribute("类型", "s");
                        nde = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        nde.AppendChild(newnode);
                        IsUpdate = true;
                    }
                    

                    //begin增加收银密码功能按钮
                    XmlNode siboliu;
                    // siboliu is declared without a value, and every block that uses it first
                    // assigns Root/单据功能描述区 (or Root) to it. The function-key blocks check for
                    // existence by the Name attribute. If the 单据功能描述区 section is missing, siboliu
                    // is null and the AppendChild throws into the catch.
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='PwdChange']") == null)
                    {
                        siboliu = objDoc.SelectSingleNode("Root/单据功能描述区");
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "PwdChange");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "Alt");

                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "Alt+V");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "V");
                        ((XmlElement)shortcutkey).SetAttribute("Text", "密码");
                        ((XmlElement)shortcutkey).SetAttribute("Icon", "");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "IsPwdChange");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "13");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "3");
                        ((XmlElement)shortcutkey).SetAttribute("image", "");
                        // nde still holds a node of objDoc (see the comment above the fintSaleType
                        // 列 step), so nde.OwnerDocument is objDoc and the child is created in the
                        // same document it is appended to. Each 执行功能 child names its command in 名称
                        // and carries 内部命令 "True".
                        XmlNode func = nde.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)func).SetAttribute("名称", "ToPwdChange");
                        ((XmlElement)func).SetAttribute("内部命令", "True");
                        shortcutkey.AppendChild(func);
                        // The child is attached to the key before the key is attached to the
                        // section. Nothing from this block is part of the document until this
                        // append.
                        siboliu.AppendChild(shortcutkey);
                        IsUpdate = true;
                    }

                    //增加充值按钮
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='Deposit']") == null)
                    {
                        // The Deposit key has the same shape as PwdChange, with Alt+R and Order
                        // "14". The existence check uses only Name, not the Key and Alt
                        // combination, so a shortcut already bound by another key is not detected.
                        siboliu = objDoc.SelectSingleNode("Root/单据功能描述区");
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "Deposit");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "Alt");

                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "Alt+R");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "R");
                        ((XmlElement)shortcutkey).SetAttribute("Text", "充值");
                        ((XmlElement)shortcutkey).SetAttribute("Icon", "");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "IsShowDeposit");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "14");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "3");
                        ((XmlElement)shortcutkey).SetAttribute("image", "");
                        XmlNode func = nde.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)func).SetAttribute("名称", "ToDeposit");
                        ((XmlElement)func).SetAttribute("内部命令", "True");
                        shortcutkey.AppendChild(func);
                        siboliu.AppendChild(shortcutkey);
                        IsUpdate = true;
                    }
                    // end 增加收银密码功能按钮

                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='SetUHSetting']") != null)
                    {
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='SetUHSetting']");
                        ((XmlElement)observer).SetAttribute("Text", "单据其他");
                        ((XmlElement)observer).SetAttribute("Type", "6");
                        IsUpdate = true;
                    }
                    //让积分在各个地区都支持
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='GetVipPoints']") == null)
                    {
                        // A missing GetVipPoints key is created with Ctrl+Y, Type "6", Order "18"
                        // and empty Conditions.
                        siboliu = objDoc.SelectSingleNode("Root/单据功能描述区");
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "GetVipPoints");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "Ctrl");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "");

                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "Ctrl+Y");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "Y");
                        ((XmlElement)shortcutkey).SetAttribute("Text", "获取积分");
                        ((XmlElement)shortcutkey).SetAttribute("Icon", "");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "18");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "6");
                        ((XmlElement)shortcutkey).SetAttribute("image", "");
                        XmlNode func = nde.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)func).SetAttribute("名称", "GetVipPoints");
                        ((XmlElement)func).SetAttribute("内部命令", "True");
                        shortcutkey.AppendChild(func);
                        siboliu.AppendChild(shortcutkey);
                        IsUpdate = true;

                    }
                    else
                    {

                        // When the key exists, only its Type is forced to "6". IsUpdate is set
                        // even if Type was already "6", which makes the flag true on every path
                        // from here on, so the Save at the end always runs.
                        XmlNode shortcutkey = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='GetVipPoints']");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "6");
                        IsUpdate = true;
                    }

                    //线上礼券
                    EventLog.WriteEntry("UpDateXML1300", "xml升级线上礼券begin：installpath=" + installPath);
                    // This uses the same create-or-adjust shape as GetVipPoints. A new
                    // UYLGiftToken key gets Ctrl+L and Order "18", the same Order as GetVipPoints;
                    // an existing one has Type and Conditions overwritten. The log lines before
                    // and after mark this step in the event log.
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='UYLGiftToken']") == null)
                    {

                        siboliu = objDoc.SelectSingleNode("Root/单据功能描述区");
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "UYLGiftToken");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "Ctrl");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "");

                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "Ctrl+L");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "L");
                        ((XmlElement)shortcutkey).SetAttribute("Text", "线上礼券");
                        ((XmlElement)shortcutkey).SetAttribute("Icon", "");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "IsGiftToken");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "Ture");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "18");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "6");
                        ((XmlElement)shortcutkey).SetAttribute("image", "");
                        XmlNode func = nde.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)func).SetAttribute("名称", "ShowUYLGiftToken");
                        ((XmlElement)func).SetAttribute("内部命令", "True");
                        shortcutkey.AppendChild(func);
                        siboliu.AppendChild(shortcutkey);
                        IsUpdate = true;

                    }
                    else
                    {
                        // Conditions is overwritten as well as Type, so any other Conditions value
                        // in the template is replaced by IsGiftToken.
                        XmlNode shortcutkey = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='UYLGiftToken']");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "6");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "IsGiftToken");
                        IsUpdate = true;
                    }
                    EventLog.WriteEntry("UpDateXML1300", "xml升级线上礼券end：installpath=" + installPath);


                    // An existing VIPDiscount key keeps its Name and its 执行功能 but loses its
                    // shortcut: Ctrl, Alt, KeyText and Key are set to empty strings. Text becomes
                    // 会员, Type becomes "10", and Conditions becomes the literal string "1=2".
                    // Nothing is done if the key is absent.
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='VIPDiscount']") != null)
                    {
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='VIPDiscount']");
                        ((XmlElement)observer).SetAttribute("Type", "10");
                        ((XmlElement)observer).SetAttribute("Text", "会员");
                        ((XmlElement)observer).SetAttribute("Ctrl", "");
                        ((XmlElement)observer).SetAttribute("Alt", "");
                        ((XmlElement)observer).SetAttribute("KeyText", "");
                        ((XmlElement)observer).SetAttribute("Key", "");
                        ((XmlElement)observer).SetAttribute("Conditions", "1=2");
                        IsUpdate = true;
                    }

                    // VIPEnterDiscount is bound to F8 with no modifier and gets no Order
                    // attribute, unlike most keys added above. EnterItem and AddNewVip below are
                    // also built without Order.
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='VIPEnterDiscount']") == null)
                    {
                        siboliu = objDoc.SelectSingleNode("Root/单据功能描述区");
                        XmlNode func;
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "VIPEnterDiscount");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "");
                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "F8");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "F8");
                        ((XmlElement)shortcutkey).SetAttribute("Text", "会员录入");
                        ((XmlElement)shortcutkey).SetAttribute("Icon", "");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "10");
                        ((XmlElement)shortcutkey).SetAttribute("image", "");
                        // func is declared in this block and assigned here. It is the same kind of
                        // 执行功能 child as in the other blocks and is created through
                        // nde.OwnerDocument.
                        func = nde.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)func).SetAttribute("名称", "VIPEnterDiscount");
                        ((XmlElement)func).SetAttribute("内部命令", "True");
                        shortcutkey.AppendChild(func);
                        siboliu.AppendChild(shortcutkey);
                        IsUpdate = true;
                    }

                    //商品录入
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='EnterItem']") == null)
                    {
                        // Adds the item-entry key, using Alt with Key "F" and Type "10", the same
                        // Type as VIPEnterDiscount.
                        siboliu = objDoc.SelectSingleNode("Root/单据功能描述区");
                        XmlNode func;
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "EnterItem");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "Alt");

                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "Alt +F");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "F");
                        ((XmlElement)shortcutkey).SetAttribute("Text", "商品录入");
                        ((XmlElement)shortcutkey).SetAttribute("Icon", "");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "10");
                        ((XmlElement)shortcutkey).SetAttribute("image", "");
                        func = nde.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)func).SetAttribute("名称", "EnterItem");
                        ((XmlElement)func).SetAttribute("内部命令", "True");
                        shortcutkey.AppendChild(func);
                        siboliu.AppendChild(shortcutkey);
                        IsUpdate = true;
                    }
                    //新增会员
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='AddNewVip']") == null)
                    {
                        // The AddNewVip key uses Type "7". Its 执行功能 名称 is AddNewVIPCustomer, which
                        // differs from the key's Name, so a search for the command has to use the
                        // child's 名称 and not the key Name.
                        siboliu = objDoc.SelectSingleNode("Root/单据功能描述区");
                        XmlNode func;
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "AddNewVip");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "Alt");

                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "Alt+A");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "A");
                        ((XmlElement)shortcutkey).SetAttribute("Text", "新增会员");
                        ((XmlElement)shortcutkey).SetAttribute("Icon", "");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "7");
                        ((XmlElement)shortcutkey).SetAttribute("image", "");
                        func = nde.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)func).SetAttribute("名称", "AddNewVIPCustomer");
                        ((XmlElement)func).SetAttribute("内部命令", "True");
                        shortcutkey.AppendChild(func);
                        siboliu.AppendChild(shortcutkey);
                        IsUpdate = true;
                    }

                    //explain 当显示会员信息时是自己的功能键区 所以type要设置为7
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='ShowVipInfo']") != null)
                    {
                        // Only Type is changed here. It joins the other keys given Type "7" in
                        // this method, AddNewVip and DoSaleByVipPoint.
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='ShowVipInfo']");
                        ((XmlElement)observer).SetAttribute("Type", "7");
                        IsUpdate = true;
                    }
                    //积分抵款--线下
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='DoSaleByVipPoint']") == null)
                    {
                        // A new DoSaleByVipPoint key is written with IsDisplay "False" and
                        // Conditions VipPointOnLine. An existing key only has Type forced to "7"
                        // in the else branch, so its IsDisplay and Conditions stay as they were.
                        siboliu = objDoc.SelectSingleNode("Root/单据功能描述区");
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "DoSaleByVipPoint");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "Ctrl");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "");

                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "Ctrl+N");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "N");
                        ((XmlElement)shortcutkey).SetAttribute("Text", "积分抵款");
                        ((XmlElement)shortcutkey).SetAttribute("Icon", "");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "VipPointOnLine");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "False");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "18");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "7");
                        ((XmlElement)shortcutkey).SetAttribute("image", "");
                        XmlNode func = nde.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)func).SetAttribute("名称", "DoSaleByVipPoint");
                        ((XmlElement)func).SetAttribute("内部命令", "True");
                        shortcutkey.AppendChild(func);
                        siboliu.AppendChild(shortcutkey);
                        IsUpdate = true;

                    }
                    else
                    {

                        XmlNode shortcutkey = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='DoSaleByVipPoint']");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "7");                        
                        IsUpdate = true;
                    }

                    // The following blocks only retag keys that already exist.
                    // SalesPromotionGroup, InputFreeItems, Quantity, Employee, ModifyUnitPrice,
                    // DeleteGridLine, HereaboutStocks and ChangeNo get Type "4", OweCustomer gets
                    // "10", and ViewSalesPromotion gets "9". Each block is skipped when its key is
                    // absent.
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='SalesPromotionGroup']") != null)
                    {
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='SalesPromotionGroup']");
                        ((XmlElement)observer).SetAttribute("Type", "4");
                        IsUpdate = true;
                    }
                    // InputFreeItems also gets the new Text 改行, replacing the caption the template
                    // had.
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='InputFreeItems']") != null)
                    {
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='InputFreeItems']");
                        ((XmlElement)observer).SetAttribute("Type", "4");
                        ((XmlElement)observer).SetAttribute("Text", "改行");
                        IsUpdate = true;
                    }

                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='Quantity']") != null)
                    {
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='Quantity']");
                        ((XmlElement)observer).SetAttribute("Type", "4");
                        IsUpdate = true;
                    }
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='Employee']") != null)
                    {
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='Employee']");
                        ((XmlElement)observer).SetAttribute("Type", "4");
                        IsUpdate = true;
                    }

                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='ModifyUnitPrice']") != null)
                    {
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='ModifyUnitPrice']");
                        ((XmlElement)observer).SetAttribute("Type", "4");
                        IsUpdate = true;
                    }
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='DeleteGridLine']") != null)
                    {
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='DeleteGridLine']");
                        ((XmlElement)observer).SetAttribute("Type", "4");
                        IsUpdate = true;
                    }
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='HereaboutStocks']") != null)
                    {
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='HereaboutStocks']");
                        ((XmlElement)observer).SetAttribute("Type", "4");
                        IsUpdate = true;
                    }
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='ChangeNo']") != null)
                    {
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='ChangeNo']");
                        ((XmlElement)observer).SetAttribute("Type", "4");
                        IsUpdate = true;
                    }
                    // OweCustomer is the only retag in this group set to "10", the Type also used
                    // for VIPDiscount, VIPEnterDiscount and EnterItem.
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='OweCustomer']") != null)
                    {
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='OweCustomer']");
                        ((XmlElement)observer).SetAttribute("Type", "10");
                        IsUpdate = true;
                    }

                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='ViewSalesPromotion']") != null)
                    {
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='ViewSalesPromotion']");
                        ((XmlElement)observer).SetAttribute("Type", "9");
                        IsUpdate = true;
                    }

                    // The test and the edit target different nodes. The test looks for a 执行功能
                    // child, under any key, whose 标识 attribute is SalesPromotion; the Type edit
                    // then goes to the key whose Name is SalesPromotion. If a template has such a
                    // child but no key with that Name, observer is null, SetAttribute throws, and
                    // the catch skips the save.
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键/执行功能[@标识='SalesPromotion']") != null)
                    {
                        XmlNode observer = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='SalesPromotion']");
                        ((XmlElement)observer).SetAttribute("Type", "9");
                        // The 执行功能 that was found has its 名称 rewritten to SetPromotionFocus. Its
                        // 标识 stays SalesPromotion, so the test above still matches on later runs
                        // and the same values are written again.
                        XmlNode excuteFunc = objDoc.SelectSingleNode("Root/单据功能描述区/功能键/执行功能[@标识='SalesPromotion']");
                        ((XmlElement)excuteFunc).SetAttribute("名称", "SetPromotionFocus");
                        IsUpdate = true;
                    }

                    // Three promotion keys follow: PromotionApply, PromotionExec and
                    // PromotionCancel, on Alt+B, Alt+G and Alt+E, with Order "1", "2" and "3" and
                    // Type "9". That Type matches the one given to ViewSalesPromotion and
                    // SalesPromotion above. Each key has its own existence check, so a template
                    // that has some of them gets only the rest.
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='PromotionApply']") == null)
                    {
                        siboliu = objDoc.SelectSingleNode("Root/单据功能描述区");
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "PromotionApply");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "Alt");

                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "Alt+B");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "B");
                        ((XmlElement)shortcutkey).SetAttribute("Text", "适用活动");
                        ((XmlElement)shortcutkey).SetAttribute("Icon", "");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "1");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "9");
                        ((XmlElement)shortcutkey).SetAttribute("image", "");
                        XmlNode func = nde.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)func).SetAttribute("名称", "PromotionApply");
                        ((XmlElement)func).SetAttribute("内部命令", "True");
                        shortcutkey.AppendChild(func);
                        siboliu.AppendChild(shortcutkey);
                        IsUpdate = true;
                    }

                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='PromotionExec']") == null)
                    {
                        siboliu = objDoc.SelectSingleNode("Root/单据功能描述区");
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "PromotionExec");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "Alt");

                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "Alt+G");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "G");
                        ((XmlElement)shortcutkey).SetAttribute("Text", "执行全部");
                        ((XmlElement)shortcutkey).SetAttribute("Icon", "");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "2");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "9");
                        ((XmlElement)shortcutkey).SetAttribute("image", "");
                        XmlNode func = nde.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)func).SetAttribute("名称", "PromotionExec");
                        ((XmlElement)func).SetAttribute("内部命令", "True");
                        shortcutkey.AppendChild(func);
                        siboliu.AppendChild(shortcutkey);
                        IsUpdate = true;
                    }

                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='PromotionCancel']") == null)
                    {
                        siboliu = objDoc.SelectSingleNode("Root/单据功能描述区");
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "PromotionCancel");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "Alt");

                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "Alt+E");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "E");
                        ((XmlElement)shortcutkey).SetAttribute("Text", "取消全部");
                        ((XmlElement)shortcutkey).SetAttribute("Icon", "");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "3");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "9");
                        ((XmlElement)shortcutkey).SetAttribute("image", "");
                        XmlNode func = nde.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)func).SetAttribute("名称", "PromotionCancel");
                        ((XmlElement)func).SetAttribute("内部命令", "True");
                        shortcutkey.AppendChild(func);
                        siboliu.AppendChild(shortcutkey);
                        IsUpdate = true;
                    }

                    //折扣券，兑换券
                    EventLog.WriteEntry("UpDateXML1300", "xml升级折扣券：installpath=" + installPath);
                    // GiftDiscount (Alt+Z, Order "19") and GiftExchange (Alt+H, Order "20") both
                    // use Type "4". The log line before this if is written on every run.
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='GiftDiscount']") == null)
                    {
                        // This is logged only when the key is actually added, so the event log
                        // shows whether this step changed the file.
                        EventLog.WriteEntry("UpDateXML1300", "xml升级折扣券begin：installpath=" + installPath);
                        siboliu = objDoc.SelectSingleNode("Root/单据功能描述区");
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "GiftDiscount");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "Alt");
                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "Alt+Z");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "Z");
                        ((XmlElement)shortcutkey).SetAttribute("Text", "折扣券");
                        ((XmlElement)shortcutkey).SetAttribute("Icon", "");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "4");
                        ((XmlElement)shortcutkey).SetAttribute("image", "");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "19");
                        // The command name is UseGiftDiscount, and GiftExchange's below is
                        // UseGiftExchange. As with AddNewVip, the 名称 differs from the key Name.
                        XmlNode func = nde.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)func).SetAttribute("名称", "UseGiftDiscount");
                        ((XmlElement)func).SetAttribute("内部命令", "True");
                        shortcutkey.AppendChild(func);
                        siboliu.AppendChild(shortcutkey);
                        IsUpdate = true;
                    }

                    // This has the same shape as GiftDiscount and is checked independently, so
                    // either key can be added without the other.
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='GiftExchange']") == null)
                    {
                        siboliu = objDoc.SelectSingleNode("Root/单据功能描述区");
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "GiftExchange");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "Alt");
                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "Alt+H");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "H");
                        ((XmlElement)shortcutkey).SetAttribute("Text", "兑换券");
                        ((XmlElement)shortcutkey).SetAttribute("Icon", "");
                        ((XmlElement)shortcutkey).SetAttribute("Conditions", "");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Type", "4");
                        ((XmlElement)shortcutkey).SetAttribute("image", "");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "20");
                        XmlNode func = nde.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)func).SetAttribute("名称", "UseGiftExchange");
                        ((XmlElement)func).SetAttribute("内部命令", "True");
                        shortcutkey.AppendChild(func);
                        siboliu.AppendChild(shortcutkey);
                        IsUpdate = true;
                    }


                    // The 收款功能描述区 section is checked as a whole. When it is missing, it is created
                    // under Root with four keys: Cancel on Escape, Confirm on F2, Voucher on F3
                    // and Remark on F4, all with Order "0". When the section exists, none of the
                    // four keys is checked or added individually.
                    XmlNode paymentKeys = objDoc.SelectSingleNode("Root/收款功能描述区");
                    if (paymentKeys == null)
                    {
                        EventLog.WriteEntry("xmlUpDateXML", "收款功能描述区");
                        // Root must exist. If this returns null, the next AppendChild throws into
                        // the catch.
                        siboliu = objDoc.SelectSingleNode("Root");
                        paymentKeys = objDoc.CreateNode(XmlNodeType.Element, "收款功能描述区", "");
                        siboliu.AppendChild(paymentKeys);
                        // Unlike the 单据功能描述区 keys, these keys get no Icon, Conditions, Type or
                        // image attribute and no 执行功能 child.
                        XmlNode shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "Cancel");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "");
                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "Escape");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "Escape");
                        ((XmlElement)shortcutkey).SetAttribute("Text", @"取消");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "0");
                        // The section was attached to Root just above, so each key appended to it
                        // becomes part of the document at once.
                        paymentKeys.AppendChild(shortcutkey);

                        // shortcutkey is reused for each new key. The previous node is already
                        // appended, so reassigning the variable does not remove it.
                        shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "Confirm");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "");
                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "F2");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "F2");
                        ((XmlElement)shortcutkey).SetAttribute("Text", @"确定");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "0");
                        paymentKeys.AppendChild(shortcutkey);

                        shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "Voucher");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "");
                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "F3");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "F3");
                        ((XmlElement)shortcutkey).SetAttribute("Text", @"票据");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "0");
                        paymentKeys.AppendChild(shortcutkey);

                        shortcutkey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)shortcutkey).SetAttribute("Name", "Remark");
                        ((XmlElement)shortcutkey).SetAttribute("Ctrl", "");
                        ((XmlElement)shortcutkey).SetAttribute("Alt", "");
                        ((XmlElement)shortcutkey).SetAttribute("KeyText", "F4");
                        ((XmlElement)shortcutkey).SetAttribute("Key", "F4");
                        ((XmlElement)shortcutkey).SetAttribute("Text", @"备注");
                        ((XmlElement)shortcutkey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)shortcutkey).SetAttribute("Order", "0");
                        paymentKeys.AppendChild(shortcutkey);

                        IsUpdate = true;
                    }

                    // The promotion-activity section is also created only as a whole. If 促销活动区
                    // already exists, its members are left untouched.
                    XmlNode promotionActivity = objDoc.SelectSingleNode("Root/促销活动区");
                    if (promotionActivity == null)
                    {
                        EventLog.WriteEntry("xmlUpDateXML", "促销活动区");
                        XmlNode Root = objDoc.SelectSingleNode("Root");
                        // The new section is stored in paymentKeys, reusing the variable from the
                        // payment section above. From here on, paymentKeys refers to 促销活动区, not
                        // 收款功能描述区.
                        paymentKeys = objDoc.CreateNode(XmlNodeType.Element, "促销活动区", "");
                        Root.AppendChild(paymentKeys);
                        // These members use "True" and "False" for IsDisplay, IsInGrid and
                        // IsConfig, not the "0" used for the SingleItem members, and number Order
                        // from 1 to 7 in append order. Only the activity name (Order 1) and the
                        // method (Order 3) have IsDisplay "True".
                        XmlNode member = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)member).SetAttribute("IsDisplay", "True");
                        ((XmlElement)member).SetAttribute("IsInGrid", "True");
                        ((XmlElement)member).SetAttribute("IsConfig", "True");
                        ((XmlElement)member).SetAttribute("Order", "1");
                        ((XmlElement)member).SetAttribute("DataType", "string");
                        ((XmlElement)member).SetAttribute("Align", "Left");
                        ((XmlElement)member).SetAttribute("Width", "200");
                        ((XmlElement)member).SetAttribute("Format", "");
                        ((XmlElement)member).SetAttribute("Conditions", "");
                        ((XmlElement)member).SetAttribute("Caption", "促销活动名称");
                        ((XmlElement)member).SetAttribute("MappingName", "fchrPromotionPloyName");
                        // Each Member is appended right after it is configured. The member
                        // variable is then reassigned to a fresh element for the next column.
                        paymentKeys.AppendChild(member);

                        member = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)member).SetAttribute("IsDisplay", "False");
                        ((XmlElement)member).SetAttribute("IsInGrid", "True");
                        ((XmlElement)member).SetAttribute("IsConfig", "True");
                        ((XmlElement)member).SetAttribute("Order", "2");
                        ((XmlElement)member).SetAttribute("DataType", "string");
                        ((XmlElement)member).SetAttribute("Align", "Left");
                        ((XmlElement)member).SetAttribute("Width", "150");
                        ((XmlElement)member).SetAttribute("Format", "");
                        ((XmlElement)member).SetAttribute("Conditions", "");
                        ((XmlElement)member).SetAttribute("Caption", "促销方案");
                        ((XmlElement)member).SetAttribute("MappingName", "fchrPromotionUnitGroupName");
                        paymentKeys.AppendChild(member);

                        member = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)member).SetAttribute("IsDisplay", "True");
                        ((XmlElement)member).SetAttribute("IsInGrid", "True");
                        ((XmlElement)member).SetAttribute("IsConfig", "True");
                        ((XmlElement)member).SetAttribute("Order", "3");
                        ((XmlElement)member).SetAttribute("DataType", "string");
                        ((XmlElement)member).SetAttribute("Align", "Left");
                        ((XmlElement)member).SetAttribute("Width", "150");
                        ((XmlElement)member).SetAttribute("Format", "");
                        ((XmlElement)member).SetAttribute("Conditions", "");
                        ((XmlElement)member).SetAttribute("Caption", "促销方式");
                        ((XmlElement)member).SetAttribute("MappingName", "fchrPromotionUnitName");
                        paymentKeys.AppendChild(member);

                        member = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)member).SetAttribute("IsDisplay", "False");
                        ((XmlElement)member).SetAttribute("IsInGrid", "True");
                        ((XmlElement)member).SetAttribute("IsConfig", "True");
                        ((XmlElement)member).SetAttribute("Order", "4");
                        ((XmlElement)member).SetAttribute("DataType", "string");
                        ((XmlElement)member).SetAttribute("Align", "Left");
                        ((XmlElement)member).SetAttribute("Width", "150");
                        ((XmlElement)member).SetAttribute("Format", "");
                        ((XmlElement)member).SetAttribute("Conditions", "");
                        ((XmlElement)member).SetAttribute("Caption", "促销活动编号");
                        ((XmlElement)member).SetAttribute("MappingName", "fchrPromotionPloyCode");
                        paymentKeys.AppendChild(member);

                        member = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)member).SetAttribute("IsDisplay", "False");
                        ((XmlElement)member).SetAttribute("IsInGrid", "True");
                        ((XmlElement)member).SetAttribute("IsConfig", "True");
                        ((XmlElement)member).SetAttribute("Order", "5");
                        ((XmlElement)member).SetAttribute("DataType", "string");
                        ((XmlElement)member).SetAttribute("Align", "Left");
                        ((XmlElement)member).SetAttribute("Width", "150");
                        ((XmlElement)member).SetAttribute("Format", "");
                        ((XmlElement)member).SetAttribute("Conditions", "");
                        ((XmlElement)member).SetAttribute("Caption", "促销活动主题");
                        ((XmlElement)member).SetAttribute("MappingName", "fchrPromotionPloyTitle");
                        paymentKeys.AppendChild(member);

                        member = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)member).SetAttribute("IsDisplay", "False");
                        ((XmlElement)member).SetAttribute("IsInGrid", "True");
                        ((XmlElement)member).SetAttribute("IsConfig", "True");
                        ((XmlElement)member).SetAttribute("Order", "6");
                        ((XmlElement)member).SetAttribute("DataType", "string");
                        ((XmlElement)member).SetAttribute("Align", "Left");
                        ((XmlElement)member).SetAttribute("Width", "150");
                        ((XmlElement)member).SetAttribute("Format", "");
                        ((XmlElement)member).SetAttribute("Conditions", "");
                        ((XmlElement)member).SetAttribute("Caption", "有效日期范围");
                        ((XmlElement)member).SetAttribute("MappingName", "fdmDateArea");
                        paymentKeys.AppendChild(member);

                        member = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)member).SetAttribute("IsDisplay", "False");
                        ((XmlElement)member).SetAttribute("IsInGrid", "True");
                        ((XmlElement)member).SetAttribute("IsConfig", "True");
                        ((XmlElement)member).SetAttribute("Order", "7");
                        ((XmlElement)member).SetAttribute("DataType", "string");
                        ((XmlElement)member).SetAttribute("Align", "Left");
                        ((XmlElement)member).SetAttribute("Width", "150");
                        ((XmlElement)member).SetAttribute("Format", "");
                        ((XmlElement)member).SetAttribute("Conditions", "");
                        ((XmlElement)member).SetAttribute("Caption", "严格执行");
                        ((XmlElement)member).SetAttribute("MappingName", "fchrMustBeExec");
                        paymentKeys.AppendChild(member);

                        IsUpdate = true;
                    }

                    // Logs the final flag. As noted at its declaration, it is true on every path
                    // that reaches this line.
                    EventLog.WriteEntry("xmlUpDateXML", "xml升级：isUpdate=" + IsUpdate);
                    if (IsUpdate)
                    {
                        EventLog.WriteEntry("xmlUpDateXML", "xml升级：修改后的objDoc准备保存");
                        // Save writes the document back to the same path it was loaded from,
                        // replacing the file. An I/O failure here throws and is logged by the
                        // catch.
                        objDoc.Save(filePath);
                    }
                    // Clears only this local reference; the method keeps the document nowhere
                    // else.
                    objDoc = null;


                }
            }
            catch (Exception e)
            {
                // Only e.Message is logged, without the exception type or stack trace, and the
                // method then returns normally, so UpdateForXML1300 carries on with the next file.
                // In-memory edits made before the exception are discarded because the Save above
                // was never reached.
                EventLog.WriteEntry("xmlUpDateXML", "xml升级：异常：" + e.Message);
            } 
        }

        /// <summary>
        /// Appends three attributes, Name, Type and image, to objNode, creating each one through
        /// objDoc. XmlAttributeCollection.Append replaces an existing attribute with the same name,
        /// so calling this on a key that already has a Type leaves one Type with the new value
        /// instead of two. objNode must be an element: for other node kinds Attributes is null and
        /// the first Append throws.
        /// </summary>
        public static void UpDateShortCut(XmlDocument objDoc, ref XmlNode objNode, string name, string Type, string image)
        {
            // objDoc must be the document that owns objNode. Appending an attribute created by a
            // different document throws ArgumentException.
            XmlAttribute xmlName = objDoc.CreateAttribute("Name");
            xmlName.Value = name;
            objNode.Attributes.Append(xmlName);
            XmlAttribute xmlType = objDoc.CreateAttribute("Type");
            xmlType.Value = Type;
            objNode.Attributes.Append(xmlType);
            // XML attribute names are case-sensitive. The lowercase image here matches the image
            // attribute set on the keys built in UpDateForRetailXML; any other casing would add a
            // separate attribute.
            XmlAttribute xmlImage = objDoc.CreateAttribute("image");
            xmlImage.Value = image;
            objNode.Attributes.Append(xmlImage);
        }
    }
}
