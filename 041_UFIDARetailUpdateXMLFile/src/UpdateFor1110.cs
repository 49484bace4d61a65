/*
 * Applies a further upgrade to the zh-CN and zh-TW receipt templates. For each file,
 * UpDateForRetailXML adds an empty 折扣卡卡号 attribute to Root/折扣/折扣卡 and inserts a ViewSalesPromotion
 * shortcut right after the SalesPromotionGroup one. It then adds an fdtmEnd member through
 * UpdateHelper and switches the fintvaliddays member's DataType from bool to int. The shortcut
 * lookups by Name rely on entries that already carry Name attributes. The file is saved only when
 * a step reports a change, and exceptions are logged to the event log.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Xml;

namespace UFIDA.Retail.UpdateXMLFile
{
    /// <summary>
    /// Stateless; both methods are static.
    /// </summary>
    public class UpdateFor1110
    {
        /// <summary>
        /// 升级xml
        /// </summary>
        public static void UpdateForXml1110(string installPath)
        {
            // The templates are processed one after the other, each inside its own try/catch, so a
            // failure in the first does not stop the second.
            EventLog.WriteEntry("xmlUpDateXML", "UpdateForXml1110");
            UpDateForRetailXML(installPath, "单据_零售单模板.xml", "zh-CN");
            UpDateForRetailXML(installPath, "单据_零售单模板_zh-TW.xml", "zh-TW");
        }

        #region xml升级

        /// <summary>
        /// 升级Retail XML文件
        /// </summary>
        public static void UpDateForRetailXML(string installPath, string xmlFileName, string lanType)
        {
            try
            {
                System.Diagnostics.EventLog.WriteEntry("UpDateXML1110", "xml升级：installpath=" + installPath);
                string fullFIleName = installPath + @"\Data\XML\Receipt\" + xmlFileName;
                if (System.IO.File.Exists(fullFIleName))
                {
                    System.Xml.XmlDocument objDoc = new System.Xml.XmlDocument();
                    objDoc.Load(fullFIleName);
                    System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "objDoc文件读取成功！" + fullFIleName);
                    bool blnUpdate = false;  //是否修改了objDoc

                    // 1.  查看活动功能键
                    XmlNode objShortCutNode = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='ViewSalesPromotion']");
                    XmlNode objShortCutNodeSalesPromotionGroup = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='SalesPromotionGroup']");
                    // SetAttribute writes an empty 折扣卡卡号 over any existing value on every run, but
                    // does not set blnUpdate, so this edit reaches disk only when a later step
                    // also changes the file.
                    XmlNode objDisCardNode = objDoc.SelectSingleNode("Root/折扣/折扣卡");
                    //添加折扣卡节点属性
                    if (objDisCardNode != null)
                    {
                        ((XmlElement)objDisCardNode).SetAttribute("折扣卡卡号", "");
                    }
                    // Added only when no shortcut is named ViewSalesPromotion; the template must
                    // then have a SalesPromotionGroup entry, or the null reference throws and the
                    // file is not saved.
                    if (objShortCutNode == null)
                    {
                        objShortCutNode = objShortCutNodeSalesPromotionGroup.OwnerDocument.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)objShortCutNode).SetAttribute("Name", "ViewSalesPromotion");
                        ((XmlElement)objShortCutNode).SetAttribute("Ctrl", "Control");
                        ((XmlElement)objShortCutNode).SetAttribute("Alt", "");
                        ((XmlElement)objShortCutNode).SetAttribute("KeyText", "Ctrl+E");
                        ((XmlElement)objShortCutNode).SetAttribute("Key", "E");
                        // Text is set only for zh-CN and zh-TW; other values leave the entry
                        // without Text.
                        if (lanType == "zh-CN")
                        {
                            ((XmlElement)objShortCutNode).SetAttribute("Text", "查看活动");
                        }
                        else if (lanType == "zh-TW")
                        {
                            ((XmlElement)objShortCutNode).SetAttribute("Text", "查看活動");
                        }
                        ((XmlElement)objShortCutNode).SetAttribute("Icon", "");
                        ((XmlElement)objShortCutNode).SetAttribute("IsDisplay", "True");
                        ((XmlElement)objShortCutNode).SetAttribute("Type", "4");
                        ((XmlElement)objShortCutNode).SetAttribute("image", "");
                        XmlNode objExecuteNode = objShortCutNode.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)objExecuteNode).SetAttribute("名称", "ViewSalesPromotion");
                        ((XmlElement)objExecuteNode).SetAttribute("内部命令", "True");
                        objShortCutNode.AppendChild(objExecuteNode);

                        // InsertAfter places the new entry directly after SalesPromotionGroup
                        // inside the same parent.
                        objShortCutNodeSalesPromotionGroup.ParentNode.InsertAfter(objShortCutNode, objShortCutNodeSalesPromotionGroup);
                        blnUpdate = true;
                    }

                    //增加VIP有效期至字段
                    objShortCutNode = objDoc.SelectSingleNode("Root/VipConsumer/BaseInfo/Member[@MappingName='fdtmEnd']");
                    if (objShortCutNode == null)
                    {
                        objShortCutNode = objDoc.SelectSingleNode("Root/VipConsumer/BaseInfo/Member[@MappingName='fchrVIPCusDefine26']");
                        // The helper call comes before the OR, so it always runs, and an earlier
                        // true in blnUpdate survives a false result.
                        blnUpdate = UpdateHelper.CreateVipBaseInofByAfterNode(objShortCutNode, "fdtmEnd", "DateTime", "", "1", "有效期至") || blnUpdate;
                    }

                    //更改字段类型Bool ==> int
                    objShortCutNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fintvaliddays']");
                    // The match is exact and case-sensitive on 'bool', so an already converted
                    // member is left alone; a found member must carry a DataType attribute.
                    if (objShortCutNode != null && objShortCutNode.Attributes["DataType"].Value == "bool")
                    {
                        ((XmlElement)objShortCutNode).SetAttribute("DataType", "int");
                        blnUpdate = true;
                    }
                    System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "xml升级：isUpdate=" + blnUpdate.ToString());
                    if (blnUpdate)
                    {
                        System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "xml升级：修改后的objDoc准备保存");
                        objDoc.Save(fullFIleName);
                    }
                    objDoc = null;
                }//end if(XML文件是否存在)
            }
            catch (System.Exception ex)
            {
                System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "xml升级：异常：" + ex.Message);
            }
        }

        /// <summary>
        /// Same steps as UpdateFor1100.UpDateShortCut: appends or replaces Name, Type and image on
        /// objNode.
        /// </summary>
        public static void UpDateShortCut(XmlDocument objDoc, ref XmlNode objNode, string name, string Type, string image)
        {
            XmlAttribute objName = objDoc.CreateAttribute("Name");
            objName.Value = name;
            objNode.Attributes.Append(objName);
            XmlAttribute objType = objDoc.CreateAttribute("Type");
            objType.Value = Type;
            objNode.Attributes.Append(objType);
            XmlAttribute objImage = objDoc.CreateAttribute("image");
            objImage.Value = image;
            objNode.Attributes.Append(objImage);
        }
        #endregion
    }
}
