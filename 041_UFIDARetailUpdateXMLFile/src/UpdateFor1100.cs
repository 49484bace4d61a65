/*
 * Upgrades the receipt template XML files and the application config to a newer layout.
 * UpdateForXml1100 runs UpDateForRetailXML once for the zh-CN template and once for the zh-TW
 * template, then UpdateForRetailConfig adds an English culture to the config. UpDateForRetailXML
 * gives each SingleItem member an IsInGrid flag. For a template whose shortcut area has not been
 * upgraded yet, it rebuilds that area in a fixed order and stamps Name, Type and image on each
 * entry through UpDateShortCut. Each file is saved only when changed, and failures are written to
 * the Windows event log instead of being thrown.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Xml;

namespace UFIDA.Retail.UpdateXMLFile
{
    /// <summary>
    /// Static only; each call loads, edits and saves its own XmlDocument, so nothing is shared
    /// between calls.
    /// </summary>
    public class UpdateFor1100
    {
        /// <summary>
        /// 升级xml
        /// </summary>
        public static void UpdateForXml1100(string installPath)
        {
            // Marks the start of this step in the Windows event log under the source
            // 'xmlUpDateXML'.
            EventLog.WriteEntry("xmlUpDateXML", "UpdateForXml1100");
            // The two templates are handled independently: a missing file is skipped and a failing
            // one is logged, and neither stops the next call.
            UpDateForRetailXML(installPath, "单据_零售单模板.xml", "zh-CN");
            UpDateForRetailXML(installPath, "单据_零售单模板_zh-TW.xml", "zh-TW");
            // Runs after both templates whatever their outcome; the config step has its own
            // try/catch.
            UpdateForRetailConfig(installPath);
        }

        #region 门店工作台配置语言中辅助功能
        /// <summary>
        /// 门店工作台添加英语
        /// </summary>
        private static void UpdateForRetailConfig(string installPath)
        {
            try
            {
                // Same location UpdateFor1010 edits; if the file is missing, nothing happens.
                installPath = installPath + "\\bin\\UFIDA.Retail.ControlPanel.exe.Config";
                if (File.Exists(installPath))
                {
                    XmlDocument objDoc = new XmlDocument();
                    objDoc.Load(installPath);

                    // Takes the first sectionGroup under configSections in document order,
                    // whatever its name; the culture2 section is appended to that group.
                    XmlNode objSectionGroup = objDoc.SelectSingleNode("configuration/configSections/sectionGroup");
                    XmlNode objcultures = objDoc.SelectSingleNode("configuration/cultures");

                    XmlNode objNewChild;
                    bool blnIsUpdate = false;

                    // The duplicate check looks under every sectionGroup, so a culture2 section
                    // anywhere blocks the insert; if configSections has no sectionGroup at all,
                    // nothing is added.
                    if (objSectionGroup != null && objDoc.SelectSingleNode("configuration/configSections/sectionGroup/section[@name='culture2']") == null)
                    {
                        objNewChild = objDoc.CreateNode(XmlNodeType.Element, "section", "");
                        ((XmlElement)objNewChild).SetAttribute("name", "culture2");
                        ((XmlElement)objNewChild).SetAttribute("type", "UFIDA.Retail.Common.CultureConfigurationSection,UFIDA.Retail.Common");
                        objSectionGroup.AppendChild(objNewChild);
                        blnIsUpdate = true;
                    }

                    // Only extends an existing cultures element, such as the one
                    // UpdateForMultiLanguage creates; the new entry continues the numbering with
                    // index 2 after culture0 and culture1.
                    if (objcultures != null && objDoc.SelectSingleNode("configuration/cultures/culture2") == null)
                    {
                        objNewChild = objDoc.CreateNode(XmlNodeType.Element, "culture2", "");
                        ((XmlElement)objNewChild).SetAttribute("index", "2");
                        ((XmlElement)objNewChild).SetAttribute("desc", "English");
                        ((XmlElement)objNewChild).SetAttribute("code", "en-US");
                        objcultures.AppendChild(objNewChild);
                        blnIsUpdate = true;
                    }

                    // Saving only on change keeps a second run from rewriting the file.
                    if (blnIsUpdate)
                    {
                        objDoc.Save(installPath);
                    }
                    objDoc = null;
                }
            }
            catch (System.Exception)
            {
                // The logged text is fixed and carries no exception detail.
                System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "xml升级：门店配置增加英语");
            }
        }
        #endregion

        #region xml升级

        /// <summary>
        /// 升级Retail XML文件
        /// </summary>
        public static void UpDateForRetailXML(string installPath, string xmlFileName, string LanType)
        {
            try
            {
                // This entry uses the source 'UpDateXML', unlike the other entries in this class.
                System.Diagnostics.EventLog.WriteEntry("UpDateXML", "xml升级：installpath=" + installPath);
                // Templates live under Data\XML\Receipt below the install root; the file name is
                // appended as given.
                string fullFIleName = installPath + @"\Data\XML\Receipt\" + xmlFileName;
                if (System.IO.File.Exists(fullFIleName))
                {
                    System.Xml.XmlDocument objDoc = new System.Xml.XmlDocument();
                    objDoc.Load(fullFIleName);
                    System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "objDoc文件读取成功！" + fullFIleName);
                    bool blnUpdate = false;  //是否修改了objDoc

                    //1.为单据实体区添加 IsInGrid 属性，使用的SelectSingleNode方法，相应的添加属性比较方便，
                    //  如果取出的Section包括附表，添加属性的时候需要区别对待，可以使用SelectNode方法
                    XmlNode objSingleItemNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                    // Walks every child of SingleItem; if the template has no
                    // Root/开单实体区/SingleItem node, the call throws here, the catch logs it and the
                    // file is not saved.
                    for (int i = 0; i < objSingleItemNode.ChildNodes.Count; i++)
                    {
                        // Children that already carry IsInGrid keep their value, so a rerun adds
                        // nothing in this step.
                        if (objSingleItemNode.ChildNodes[i].Attributes["IsInGrid"] == null)
                        {
                            XmlAttribute objIsInGridAttribute = objDoc.CreateAttribute("IsInGrid");
                            // Every child without IsInGrid must have a MappingName attribute;
                            // lower-casing makes the match case-insensitive, so 'fchrItemCode'
                            // becomes 'fchritemcode' and gets '1'.
                            string strMappingName = objSingleItemNode.ChildNodes[i].Attributes["MappingName"].Value.ToLower();
                            // Sixteen mapping names get '1': the six listed from fchritemcode to
                            // flotmoney plus fchrfree1 through fchrfree10; every other member gets
                            // '0'.
                            if (strMappingName.Equals("fchritemcode") || strMappingName.Equals("fchritemname") ||
                                strMappingName.Equals("flotquantity") ||
                                strMappingName.Equals("flotquoteprice") ||
                                strMappingName.Equals("flotprice") ||
                                strMappingName.Equals("flotmoney") ||
                                strMappingName.Equals("fchrfree1") ||
                                strMappingName.Equals("fchrfree2") ||
                                strMappingName.Equals("fchrfree3") ||
                                strMappingName.Equals("fchrfree4") ||
                                strMappingName.Equals("fchrfree5") ||
                                strMappingName.Equals("fchrfree6") ||
                                strMappingName.Equals("fchrfree7") ||
                                strMappingName.Equals("fchrfree8") ||
                                strMappingName.Equals("fchrfree9") ||
                                strMappingName.Equals("fchrfree10"))
                            {
                                objIsInGridAttribute.Value = "1";
                            }
                            else
                            {
                                objIsInGridAttribute.Value = "0";
                            }
                            // Append puts the new attribute last in the member's attribute list.
                            objSingleItemNode.ChildNodes[i].Attributes.Append(objIsInGridAttribute);
                            blnUpdate = true;
                        }
                    }

                    //2.为单据功能描述区 功能键 添加 Name 属性和Type 属性,添加image属性，修改功能描述
                    XmlNode objShortCutNode = objDoc.SelectSingleNode("Root/单据功能描述区");
                    // A first shortcut without a Name attribute means the area has not been
                    // rebuilt. After a rebuild the first entry is the Escape one named 'Exit', so
                    // the whole block is skipped on later runs.
                    if (objShortCutNode.FirstChild.Attributes["Name"] == null)
                    {
                        // Clone is a deep copy that acts as a pool of the original entries. Each
                        // listed key is taken from it, copied back into the area and removed from
                        // the pool, so the final loop only sees entries not handled by name.
                        XmlNode objShortCutNodeTemp = objShortCutNode.Clone();
                        // RemoveAll clears the attributes of 单据功能描述区 as well as its children; the
                        // area is then refilled in the order of the blocks below, not the
                        // template's original order.
                        objShortCutNode.RemoveAll(); //清空功能键区
                        XmlNode objshortCutNodeFirst;

                        //--------------------------------功能键区-------------------------------------------------
                        //Escape
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='Escape']");
                        // Each listed key must exist in the pool; a null lookup makes
                        // UpDateShortCut throw, the catch logs it and nothing is saved. Escape and
                        // K form Type 1; O, U, T and F5 form Type 2.
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "Exit", "1", "lbIconExit.png");
                        // ImportNode makes a deep copy for objDoc, so the node appended here is
                        // separate from the pool entry removed on the next line.
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //Ctrl+K
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='K']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "LockedScreen", "1", "lbIconLock.png");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //Ctrl+O
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='O']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "PresellBill", "2", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //Ctrl+U
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='U']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "Shipment", "2", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //Ctrl+T
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='T']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "PresellBack", "2", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //F5
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='F5']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "ChangeStatus", "2", "");
                        // The label is replaced only when it still holds the exact old text for
                        // the template's language; any other label stays as it is.
                        if (LanType.Equals("zh-CN") && objshortCutNodeFirst.Attributes["Text"].Value == "退货切换")
                        {
                            objshortCutNodeFirst.Attributes["Text"].Value = "退货";
                        }
                        if (LanType.Equals("zh-TW") && objshortCutNodeFirst.Attributes["Text"].Value == "退貨切換")
                        {
                            objshortCutNodeFirst.Attributes["Text"].Value = "退貨";
                        }
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //键盘
                        objshortCutNodeFirst = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Name", "KeyBoard");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Ctrl", "Control");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Alt", "");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("KeyText", "Ctrl+J");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Key", "J");
                        // Text is set only for zh-CN and zh-TW; any other LanType leaves this new
                        // KeyBoard entry without a Text attribute.
                        if (LanType.Equals("zh-CN"))
                        {
                            ((XmlElement)objshortCutNodeFirst).SetAttribute("Text", "虚拟键盘");
                        }
                        if (LanType.Equals("zh-TW"))
                        {
                            ((XmlElement)objshortCutNodeFirst).SetAttribute("Text", "虛擬鍵盤");
                        }
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Icon", "");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Conditions", "IsTouchPanel");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("IsDisplay", "True");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Type", "3");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("image", "lbIconKeyboard.png");
                        // The new entry gets an 执行功能 child naming the internal command
                        // ShowKeyBoard; OwnerDocument here is objDoc, so nothing needs importing.
                        XmlNode objExecuteNode = objShortCutNode.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)objExecuteNode).SetAttribute("名称", "ShowKeyBoard");
                        ((XmlElement)objExecuteNode).SetAttribute("内部命令", "True");
                        ((XmlElement)objshortCutNodeFirst).AppendChild(objExecuteNode);
                        // Built in objDoc rather than taken from the pool, so it is appended
                        // directly; it opens Type 3 and carries Conditions 'IsTouchPanel'.
                        objShortCutNode.AppendChild(objshortCutNodeFirst);

                        //类别3
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='H']");
                        // Type 3 continues with the H, Q, F8, B and F6 keys, each given its own
                        // image file.
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "PrintOnOff", "3", "lbIconPrint.png");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //Ctrl+Q
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='Q']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "OpenCashDrawer", "3", "lbIconMoney.png");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //F8
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='F8']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "VIPDiscount", "3", "lbIconVIP.png");
                        // Unlike the F5 and F labels, this one is overwritten with 'VIP' for every
                        // language and whatever the old text was.
                        objshortCutNodeFirst.Attributes["Text"].Value = "VIP";
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //Ctrl+B
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='B']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "RepairReceipt", "3", "lbIconAdd.png");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //F6
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='F6']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "ResumeReceipt", "3", "lbIconHang.png");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //类别4
                        //F7
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='F7']");
                        // Type 4 holds F7, F9, F10, F11, P, D and W, all with an empty image; the
                        // M key also gets Type 4 but is appended after the Type 8 entry.
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "SceneDiscount", "4", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //F9
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='F9']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "DiscountCard", "4", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //F10
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='F10']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "SalesPromotion", "4", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //F11
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='F11']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "SalesPromotionGroup", "4", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //Ctrl+P
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='P']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "PrintLastReceipt", "4", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //Ctrl+D
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='D']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "ClearReceipt", "4", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        // This removes the pool's first Key 'D' entry; the Type 7 block below
                        // looks that key up again.
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //Ctrl+W
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='W']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "ModifyPos", "4", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //类别5
                        //F
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='F']");
                        // Type 5 covers F, F3, F4, F12, Delete and G.
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "InputFreeItems", "5", "");
                        // As with F5, the label changes only from the exact old zh-CN or zh-TW
                        // text.
                        if (LanType.Equals("zh-CN") && objshortCutNodeFirst.Attributes["Text"].Value == "其他项")
                        {
                            objshortCutNodeFirst.Attributes["Text"].Value = "修改";
                        }
                        if (LanType.Equals("zh-TW") && objshortCutNodeFirst.Attributes["Text"].Value == "其他項")
                        {
                            objshortCutNodeFirst.Attributes["Text"].Value = "修改";
                        }
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //F3
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='F3']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "Quantity", "5", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //F4
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='F4']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "Employee", "5", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //F12
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='F12']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "ModifyUnitPrice", "5", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //Delete
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='Delete']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "DeleteGridLine", "5", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //G
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='G']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "HereaboutStocks", "5", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //类别6
                        //Ctrl+N
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='N']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "DoSaleByVipPoint", "6", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //Ctrl+I
                        objshortCutNodeFirst = objDoc.CreateNode(XmlNodeType.Element, "功能键", "");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Name", "ShowVipInfo");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Ctrl", "Control");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Alt", "");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("KeyText", "Ctrl+I");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Key", "I");
                        // Both languages get the same label, and other LanType values get none.
                        if (LanType.Equals("zh-CN"))
                        {
                            ((XmlElement)objshortCutNodeFirst).SetAttribute("Text", "VIP信息");
                        }
                        if (LanType.Equals("zh-TW"))
                        {
                            ((XmlElement)objshortCutNodeFirst).SetAttribute("Text", "VIP信息");
                        }
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Icon", "");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Conditions", "");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Order", "");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("IsDisplay", "True");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("Type", "6");
                        ((XmlElement)objshortCutNodeFirst).SetAttribute("image", "");
                        objExecuteNode = objShortCutNode.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
                        ((XmlElement)objExecuteNode).SetAttribute("名称", "ShowVipCusInfo");
                        ((XmlElement)objExecuteNode).SetAttribute("内部命令", "True");
                        ((XmlElement)objshortCutNodeFirst).AppendChild(objExecuteNode);
                        // A Key 'I' entry from the template is never copied because the final loop
                        // skips it, so this built entry, with command ShowVipCusInfo, takes its
                        // place.
                        objShortCutNode.AppendChild(objshortCutNodeFirst);

                        //类别7
                        //Ctrl+D
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='D']");
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "SetUHSetting", "7", "");
                        if (LanType.Equals("zh-CN") && objshortCutNodeFirst.Attributes["Text"].Value == "单据其他")
                        {
                            objshortCutNodeFirst.Attributes["Text"].Value = "修改";
                        }
                        if (LanType.Equals("zh-TW") && objshortCutNodeFirst.Attributes["Text"].Value == "單據其他")
                        {
                            objshortCutNodeFirst.Attributes["Text"].Value = "修改";
                        }
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //类别8
                        //F2
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='F2']");
                        // F2 is the only Type 8 entry.
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "Save", "8", "moIconCash.png");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //类别4
                        //M
                        objshortCutNodeFirst = objShortCutNodeTemp.SelectSingleNode("功能键[@Key='M']");
                        // M gets Type 4 but lands after F2, at the end of the ordered list.
                        UpDateShortCut(objDoc, ref objshortCutNodeFirst, "OweCustomer", "4", "");
                        objShortCutNode.AppendChild(objDoc.ImportNode(objshortCutNodeFirst, true));
                        objShortCutNodeTemp.RemoveChild(objshortCutNodeFirst);

                        //--------------------------------功能键区至此已添加全部属性-------------------------------------------------

                        //添加其余的功能键
                        for (int i = 0; i < objShortCutNodeTemp.ChildNodes.Count; i++)
                        {
                            XmlNode objNodeTemp = objShortCutNodeTemp.ChildNodes[i];

                            if (!(objNodeTemp.Attributes["Key"].Value.Equals("I") ||
                                objNodeTemp.Attributes["Key"].Value.Equals("F1")))     //跳过F1、Ctrl+I
                            {
                                // Leftovers get their Text as Name and an empty Type and image, so
                                // an entry with Text 'X' ends up with Name 'X' and Type ''.
                                UpDateShortCut(objDoc, ref objNodeTemp, objNodeTemp.Attributes["Text"].Value, "", "");
                                objShortCutNode.AppendChild(objDoc.ImportNode(objNodeTemp, true));
                            }
                        }
                        // Reached only when every lookup above succeeded.
                        blnUpdate = true;
                    }//end //2.为单据功能描述区 功能键 添加 Name 属性和Type 属性

                    // The flag covers both the IsInGrid step and the shortcut rebuild.
                    System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "xml升级：isUpdate=" + blnUpdate.ToString());
                    if (blnUpdate)
                    {
                        System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "xml升级：修改后的objDoc准备保存");
                        // Save overwrites the template in place.
                        objDoc.Save(fullFIleName);
                    }
                    objDoc = null;
                }//end if(XML文件是否存在)
            }
            catch (System.Exception ex)
            {
                // Only the exception message is logged; an exception raised before Save leaves the
                // template on disk unchanged.
                System.Diagnostics.EventLog.WriteEntry("xmlUpDateXML", "xml升级：异常：" + ex.Message);
            }
        }

        /// <summary>
        /// Appends Name, Type and image attributes to objNode with the given values;
        /// XmlAttributeCollection.Append replaces an attribute of the same name, so a repeat call
        /// overwrites rather than duplicates. objNode is passed by ref but never reassigned, and a
        /// null node throws NullReferenceException.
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
