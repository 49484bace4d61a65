/*
 * Adds missing entries to two receipt template XML files under an install folder: field members,
 * grid-fill columns and function keys, each created only when an XPath lookup finds nothing.
 * UpdateForXML1250 calls UpDateForRetailXML once per template file. Each call loads the file, runs
 * its check-then-append blocks, and writes the file back only when at least one node was added, so
 * running it again on an updated file changes nothing. Progress and errors go to the Windows event
 * log, and exceptions inside the per-file method are caught there and not rethrown. UpDateShortCut
 * is a separate helper that appends Name, Type and image attributes to a given node.
 */
using System;
using System.Xml;
using System.IO;
using System.Diagnostics;

namespace UFIDA.Retail.UpdateXMLFile
{
    /// <summary>
    /// Holds only static methods and no fields, so calls share no state; each UpDateForRetailXML
    /// call builds and discards its own XmlDocument.
    /// </summary>
    public class UpdateFor1250
    {
        /// <summary>
        /// 更新XML文件
        /// </summary>
        /// <param name="installPath">安装路径</param>
        public static void UpdateForXML1250(string installPath)
        {
            // This call sits outside any try block. EventLog.WriteEntry registers the named source
            // on first use if it does not exist, which can require elevated rights, so a failure
            // here propagates to the caller before either file is touched.
            System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "UpdateForXML1250");
            // The two files are handled one after the other, and each call has its own try/catch,
            // so an error in the zh-CN template does not stop the zh-TW template from being
            // patched.
            UpDateForRetailXML(installPath, "单据_零售单模板.xml", "zh-CN");
            UpDateForRetailXML(installPath, "单据_零售单模板_zh-TW.xml", "zh-TW");
        }

        /// <summary>
        /// Loads the template, runs every check-then-append block in turn, and saves only if
        /// isUpdate was set. A missing file is only logged. Any exception, such as a missing parent
        /// node, ends the method before Save, so none of that file's additions are written.
        /// </summary>
        public static void UpDateForRetailXML(string installPath, string xmlFileName, string lanType)
        {

            try
            {
                System.Diagnostics.EventLog.WriteEntry("zUpDateXML1250", "xml升级：installpath=" + installPath);
                // installPath is joined by plain concatenation, e.g. "C:\App" gives
                // "C:\App\Data\XML\Receipt\单据_零售单模板.xml"; no separator is inserted or removed.
                string FileName = installPath + "\\Data\\XML\\Receipt\\" + xmlFileName;
                System.Diagnostics.EventLog.WriteEntry("zzUpDateXML1250", "xml升级：installpath=" + FileName);

                // When the file is absent, control goes to the else branch, which only logs, so an
                // install without one of the templates is not treated as an error.
                if (System.IO.File.Exists(FileName))
                {
                    XmlDocument objDoc = new XmlDocument();
                    // With no resolver, Load does not fetch external DTDs or entities referenced
                    // by the file.
                    objDoc.XmlResolver = null;
                    objDoc.Load(FileName);
                    System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "objDoc文件读取成功！" + FileName);

                    // Set to true by every block that appends a node; it is the only condition for
                    // writing the file back, so an already-current file keeps its content and
                    // timestamp.
                    bool isUpdate = false;
                    XmlNode objNode;

                    // Each block follows the same pattern: look up the node by a key attribute,
                    // and create it only when the lookup returns null, which keeps repeated runs
                    // from adding duplicates.
                    objNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotQuantityInTime']");
                    if (objNode == null)
                    {
                        // Passing an empty namespace URI creates an element with no namespace.
                        // Attributes appear in the saved file in the order they are set here.
                        objNode = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)objNode).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objNode).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objNode).SetAttribute("IsConfig", "0");
                        ((XmlElement)objNode).SetAttribute("Order", "71");
                        ((XmlElement)objNode).SetAttribute("DataType", "string");
                        ((XmlElement)objNode).SetAttribute("Align", "Right");
                        ((XmlElement)objNode).SetAttribute("Width", "100");
                        ((XmlElement)objNode).SetAttribute("Format", "");
                        ((XmlElement)objNode).SetAttribute("Caption", "flotQuantityInTime");
                        ((XmlElement)objNode).SetAttribute("Conditions", "");
                        ((XmlElement)objNode).SetAttribute("MappingName", "flotQuantityInTime");
                        // The parent is looked up again in each block. If the SingleItem element
                        // is missing, singleItem is null and AppendChild throws, which the outer
                        // catch logs, and nothing is saved.
                        XmlNode singleItem = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        singleItem.AppendChild(objNode);
                        isUpdate = true;
                    }
                    // Same layout as the previous member, including the shared Order value of 71;
                    // only the mapping name and caption differ.
                    objNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotECMoneySum']");
                    if (objNode == null)
                    {
                        objNode = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)objNode).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objNode).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objNode).SetAttribute("IsConfig", "0");
                        ((XmlElement)objNode).SetAttribute("Order", "71");
                        ((XmlElement)objNode).SetAttribute("DataType", "string");
                        ((XmlElement)objNode).SetAttribute("Align", "Right");
                        ((XmlElement)objNode).SetAttribute("Width", "100");
                        ((XmlElement)objNode).SetAttribute("Format", "");
                        ((XmlElement)objNode).SetAttribute("Caption", "flotECMoneySum");
                        ((XmlElement)objNode).SetAttribute("Conditions", "");
                        ((XmlElement)objNode).SetAttribute("MappingName", "flotECMoneySum");
                        XmlNode singleItem = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        singleItem.AppendChild(objNode);
                        isUpdate = true;
                    }
                    // Grid-fill columns live under a different parent and are matched on the 网格列
                    // attribute rather than MappingName. 网格列 and 节点名称 both get the member's
                    // mapping name.
                    objNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='flotECMoneySum']");
                    if (objNode == null)
                    {
                        XmlNode d = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)d).SetAttribute("网格列", "flotECMoneySum");
                        ((XmlElement)d).SetAttribute("节点名称", "flotECMoneySum");
                        ((XmlElement)d).SetAttribute("类型", "s");
                        // objNode is reused to hold the parent here; the next block overwrites it
                        // with a fresh lookup, so the reuse has no effect on later checks.
                        objNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        objNode.AppendChild(d);
                        isUpdate = true;
                    }

                    // Unlike the first two members, this one and the next use DataType "double"
                    // and a non-English caption.
                    objNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotBarcodeMoney']");
                    if (objNode == null)
                    {
                        objNode = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)objNode).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objNode).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objNode).SetAttribute("IsConfig", "0");
                        ((XmlElement)objNode).SetAttribute("Order", "71");
                        ((XmlElement)objNode).SetAttribute("DataType", "double");
                        ((XmlElement)objNode).SetAttribute("Align", "Right");
                        ((XmlElement)objNode).SetAttribute("Width", "100");
                        ((XmlElement)objNode).SetAttribute("Format", "");
                        ((XmlElement)objNode).SetAttribute("Caption", "散货金额");
                        ((XmlElement)objNode).SetAttribute("Conditions", "");
                        ((XmlElement)objNode).SetAttribute("MappingName", "flotBarcodeMoney");
                        XmlNode singleItem = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        singleItem.AppendChild(objNode);
                        isUpdate = true;
                    }
                    objNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotBarcodeQuantity']");
                    if (objNode == null)
                    {
                        objNode = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                        ((XmlElement)objNode).SetAttribute("IsDisplay", "0");
                        ((XmlElement)objNode).SetAttribute("IsInGrid", "0");
                        ((XmlElement)objNode).SetAttribute("IsConfig", "0");
                        ((XmlElement)objNode).SetAttribute("Order", "71");
                        ((XmlElement)objNode).SetAttribute("DataType", "double");
                        ((XmlElement)objNode).SetAttribute("Align", "Right");
                        ((XmlElement)objNode).SetAttribute("Width", "100");
                        ((XmlElement)objNode).SetAttribute("Format", "");
                        ((XmlElement)objNode).SetAttribute("Caption", "散货数量");
                        ((XmlElement)objNode).SetAttribute("Conditions", "");
                        ((XmlElement)objNode).SetAttribute("MappingName", "flotBarcodeQuantity");
                        XmlNode singleItem = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                        singleItem.AppendChild(objNode);
                        isUpdate = true;
                    }
                    // The fill columns for the two "double" members use 类型 "f", while those for
                    // the "string" members flotECMoneySum and fintSaleType use "s".
                    objNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='flotBarcodeMoney']");
                    if (objNode == null)
                    {
                        XmlNode d = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)d).SetAttribute("网格列", "flotBarcodeMoney");
                        ((XmlElement)d).SetAttribute("节点名称", "flotBarcodeMoney");
                        ((XmlElement)d).SetAttribute("类型", "f");
                        objNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        objNode.AppendChild(d);
                        isUpdate = true;
                    }
                    objNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='flotBarcodeQuantity']");
                    if (objNode == null)
                    {
                        XmlNode d = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                        ((XmlElement)d).SetAttribute("网格列", "flotBarcodeQuantity");
                        ((XmlElement)d).SetAttribute("节点名称", "flotBarcodeQuantity");
                        ((XmlElement)d).SetAttribute("类型", "f");
                        objNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        objNode.AppendChild(d);
                        isUpdate = true;
                    }

                // Only a Member entry is added for flotVipPrice; this method adds no matching fill
                // column for it.
                objNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotVipPrice']");
                if (objNode == null)
                {
                    objNode = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                    ((XmlElement)objNode).SetAttribute("IsDisplay", "0");
                    ((XmlElement)objNode).SetAttribute("IsInGrid", "0");
                    ((XmlElement)objNode).SetAttribute("IsConfig", "0");
                    ((XmlElement)objNode).SetAttribute("Order", "71");
                    ((XmlElement)objNode).SetAttribute("DataType", "double");
                    ((XmlElement)objNode).SetAttribute("Align", "Right");
                    ((XmlElement)objNode).SetAttribute("Width", "100");
                    ((XmlElement)objNode).SetAttribute("Format", "");
                    ((XmlElement)objNode).SetAttribute("Caption", "会员价");
                    ((XmlElement)objNode).SetAttribute("Conditions", "");
                    ((XmlElement)objNode).SetAttribute("MappingName", "flotVipPrice");
                    XmlNode singleItem = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                    singleItem.AppendChild(objNode);
                    isUpdate = true;
                }

                // This member differs from the others in Order (110) and Width (70).
                objNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fintSaleType']");
                if (objNode == null)
                {
                    objNode = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
                    ((XmlElement)objNode).SetAttribute("IsDisplay", "0");
                    ((XmlElement)objNode).SetAttribute("IsInGrid", "0");
                    ((XmlElement)objNode).SetAttribute("IsConfig", "0");
                    ((XmlElement)objNode).SetAttribute("Order", "110");
                    ((XmlElement)objNode).SetAttribute("DataType", "string");
                    ((XmlElement)objNode).SetAttribute("Align", "Right");
                    ((XmlElement)objNode).SetAttribute("Width", "70");
                    ((XmlElement)objNode).SetAttribute("Format", "");
                    ((XmlElement)objNode).SetAttribute("Caption", "计数或计重");
                    ((XmlElement)objNode).SetAttribute("Conditions", "");
                    ((XmlElement)objNode).SetAttribute("MappingName", "fintSaleType");
                    XmlNode singleItem = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                    singleItem.AppendChild(objNode);
                    isUpdate = true;
                }
                objNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fintSaleType']");
                if (objNode == null)
                {
                    XmlNode d = objDoc.CreateNode(XmlNodeType.Element, "列", "");
                    ((XmlElement)d).SetAttribute("网格列", "fintSaleType");
                    ((XmlElement)d).SetAttribute("节点名称", "fintSaleType");
                    ((XmlElement)d).SetAttribute("类型", "s");
                    objNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
                    objNode.AppendChild(d);
                    isUpdate = true;
                }

                // Reused for each of the three function keys below; every block assigns it a new
                // element before use.
                XmlNode objNodeKey;
                    // Function keys are matched on their Name attribute under 单据功能描述区. Each new
                    // key gets one 执行功能 child naming the command to run.
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='UYLGiftToken']") == null)
                    {
                        // If 单据功能描述区 is missing, objNode is null and the OwnerDocument access
                        // below throws, which ends the update without saving.
                        objNode = objDoc.SelectSingleNode("Root/单据功能描述区");

                        // Of the three keys, this is the only one with a non-empty Conditions
                        // value and an empty Type; the other two use Type "4" and also set an
                        // Order attribute.
                        objNodeKey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)objNodeKey).SetAttribute("Name", "UYLGiftToken");
                        ((XmlElement)objNodeKey).SetAttribute("Ctrl", "");
                        ((XmlElement)objNodeKey).SetAttribute("Alt", "Alt");
                        ((XmlElement)objNodeKey).SetAttribute("KeyText", "Alt+U");
                        ((XmlElement)objNodeKey).SetAttribute("Key", "U");
                        ((XmlElement)objNodeKey).SetAttribute("Text", "线上礼券");
                        ((XmlElement)objNodeKey).SetAttribute("Icon", "");
                        ((XmlElement)objNodeKey).SetAttribute("Conditions", "IsUYLGiftToken");
                        ((XmlElement)objNodeKey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)objNodeKey).SetAttribute("Type", "");
                        ((XmlElement)objNodeKey).SetAttribute("image", "");
                        // objNode.OwnerDocument is objDoc itself, so this is equivalent to
                        // objDoc.CreateNode.
                        XmlNode tmpnode = objNode.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)tmpnode).SetAttribute("名称", "ShowUYLGiftToken");
                        ((XmlElement)tmpnode).SetAttribute("内部命令", "True");

                        // The command child is attached before the key is added to the document;
                        // the saved result is the same in either order.
                        objNodeKey.AppendChild(tmpnode);
                        objNode.AppendChild(objNodeKey);
                        isUpdate = true;
                    }
                    // This entry and the next use a different event source name, which WriteEntry
                    // must be able to register just like the others.
                    System.Diagnostics.EventLog.WriteEntry("UpDateXML1300", "xml升级折扣券：installpath=" + installPath);
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='GiftDiscount']") == null)
                    {
                        System.Diagnostics.EventLog.WriteEntry("UpDateXML1300", "xml升级折扣券begin：installpath=" + installPath);
                        objNode = objDoc.SelectSingleNode("Root/单据功能描述区");

                        // Bound to Alt+Z with Order 19; the next key uses Alt+H and Order 20,
                        // placing it directly after this one wherever Order is used for sorting.
                        objNodeKey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)objNodeKey).SetAttribute("Name", "GiftDiscount");
                        ((XmlElement)objNodeKey).SetAttribute("Ctrl", "");
                        ((XmlElement)objNodeKey).SetAttribute("Alt", "Alt");
                        ((XmlElement)objNodeKey).SetAttribute("KeyText", "Alt+Z");
                        ((XmlElement)objNodeKey).SetAttribute("Key", "Z");
                        ((XmlElement)objNodeKey).SetAttribute("Text", "折扣券");
                        ((XmlElement)objNodeKey).SetAttribute("Icon", "");
                        ((XmlElement)objNodeKey).SetAttribute("Conditions", "");
                        ((XmlElement)objNodeKey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)objNodeKey).SetAttribute("Type", "4");
                        ((XmlElement)objNodeKey).SetAttribute("image", "");
                        ((XmlElement)objNodeKey).SetAttribute("Order", "19");
                        XmlNode tmpnode = objNode.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)tmpnode).SetAttribute("名称", "UseGiftDiscount");
                        ((XmlElement)tmpnode).SetAttribute("内部命令", "True");

                        objNodeKey.AppendChild(tmpnode);
                        objNode.AppendChild(objNodeKey);
                        isUpdate = true;
                    }
                    if (objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='GiftExchange']") == null)
                    {
                        objNode = objDoc.SelectSingleNode("Root/单据功能描述区");

                        // Built the same way as GiftDiscount; only the name, key, text, order and
                        // command name differ.
                        objNodeKey = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)objNodeKey).SetAttribute("Name", "GiftExchange");
                        ((XmlElement)objNodeKey).SetAttribute("Ctrl", "");
                        ((XmlElement)objNodeKey).SetAttribute("Alt", "Alt");
                        ((XmlElement)objNodeKey).SetAttribute("KeyText", "Alt+H");
                        ((XmlElement)objNodeKey).SetAttribute("Key", "H");
                        ((XmlElement)objNodeKey).SetAttribute("Text", "兑换券");
                        ((XmlElement)objNodeKey).SetAttribute("Icon", "");
                        ((XmlElement)objNodeKey).SetAttribute("Conditions", "");
                        ((XmlElement)objNodeKey).SetAttribute("IsDisplay", "True");
                        ((XmlElement)objNodeKey).SetAttribute("Type", "4");
                        ((XmlElement)objNodeKey).SetAttribute("image", "");
                        ((XmlElement)objNodeKey).SetAttribute("Order", "20");
                        XmlNode tmpnode = objNode.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)tmpnode).SetAttribute("名称", "UseGiftExchange");
                        ((XmlElement)tmpnode).SetAttribute("内部命令", "True");

                        objNodeKey.AppendChild(tmpnode);
                        objNode.AppendChild(objNodeKey);
                        isUpdate = true;
                    }
                    // Logs the flag before the save decision, so the event log shows whether any
                    // node was added for this file.
                    System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "xml升级：isUpdate=" + isUpdate.ToString());
                    if (isUpdate)
                    {
                        System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "xml升级：修改后的objDoc准备保存");
                        // Overwrites the template in place. A write failure, such as a read-only
                        // file, throws into the catch below and leaves the file as it was.
                        objDoc.Save(FileName);
                    }

                    objDoc = null;

                }
                else
                {
                    // Reached only when File.Exists returns false; the file is not opened in this
                    // branch.
                    System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "objDoc文件读取失败！" + FileName);
                }

            }
            catch(Exception ex)
            {
                // Only the exception message is logged, and the method returns normally, so the
                // caller cannot tell whether a file was patched.
                System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "xml升级：异常：" + ex.Message);
            }
        }

        /// <summary>
        /// Appends Name, Type and image attributes to objNode, created from objDoc so they belong
        /// to the same document. XmlAttributeCollection.Append replaces an attribute of the same
        /// name if one exists, so calling this twice leaves one of each. The caller's variable is
        /// not reassigned. If objNode is not an element, its Attributes property is null and the
        /// first Append throws.
        /// </summary>
        public static void UpDateShortCut(System.Xml.XmlDocument objDoc, ref System.Xml.XmlNode objNode, string name, string Type, string image)
        {
            XmlAttribute xmlAttrName;
            // The attribute must be created by the document that owns objNode. Appending an
            // attribute from another document throws.
            xmlAttrName = objDoc.CreateAttribute("Name");
            xmlAttrName.Value = name;
            objNode.Attributes.Append(xmlAttrName);

            XmlAttribute xmlAttrType;
            xmlAttrType = objDoc.CreateAttribute("Type");
            xmlAttrType.Value = Type;
            objNode.Attributes.Append(xmlAttrType);

            XmlAttribute xmlAttrImage;
            xmlAttrImage = objDoc.CreateAttribute("image");
            xmlAttrImage.Value = image;
            objNode.Attributes.Append(xmlAttrImage);
        }
    }
}
