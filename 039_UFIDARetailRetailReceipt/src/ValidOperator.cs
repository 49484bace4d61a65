/*
 * Patches the retail receipt template held in DocmModel so that it carries two shortcut settings,
 * then writes it back to the template file. Operator finds the 单据功能描述区 node under Root. It calls
 * CreateShortcutKey to append a Ctrl+Q entry for OpenCashDrawer when no entry names that function
 * yet. It then calls UpdateShortcutKey to move the HereaboutStocks entry from key Q to Ctrl+G.
 * Both helpers edit the shared document in place and report whether they changed it, so the caller
 * must load DocmModel before calling Operator.
 */
using System;
using UFIDA.Retail.Common;
using System.Xml;


namespace UFIDA.Retail.RetailReceipt
{
    public class ValidOperator
    {
        /// <summary>
        /// Template document edited in place by Operator; nothing in this class loads it, so the
        /// caller supplies it through DocmModel.
        /// </summary>
        private XmlDocument objDocmModel = new XmlDocument();
        public XmlDocument DocmModel
        {
            get { return objDocmModel; }
            set { objDocmModel = value; }
        }
        /// <summary>
        /// 快捷键设置 调整
        /// </summary>
        public void Operator()
        {
            // Any failure, such as a missing Root/单据功能描述区 node or an unwritable path, is swallowed
            // and Operator simply returns.
            try
            {
                string strXMLName = "单据_零售单模板";
                // The save target is built from the DataPath system parameter, giving
                // DataPath\xml\Receipt\单据_零售单模板.xml, and is then resolved by
                // Tools.GetTemplateFileFullName.
                string strPath = Tools.GetTemplateFileFullName(
                    string.Format("{0}\\xml\\Receipt\\{1}.xml",
                    Tools.GetStringSysPara("DataPath"), strXMLName));
                XmlNode objNode = objDocmModel.SelectSingleNode("Root/单据功能描述区");
                // IsSave becomes true if either helper reports a change, so one save covers both
                // edits; when both entries are already in place, neither helper changes anything
                // and the file is not rewritten.
                bool IsSave = false;
                bool IsRet = CreateShortcutKey(objNode, "Ctrl+Q", "打开钱箱", "Q", true, "OpenCashDrawer","");
                if (IsRet)
                {
                    IsSave = true;
                }
                IsRet = UpdateShortcutKey(objNode, "Ctrl+G", "周边库存", "G", "Q", true, "HereaboutStocks");
                if (IsRet)
                {
                    IsSave = true;
                }
                if (IsSave)
                {
                    objDocmModel.Save(strPath);
                    return;
                }
            }
            catch
            { }
        }
        /// <summary>
        /// 更新快捷方式
        /// </summary>
        private bool UpdateShortcutKey(XmlNode objNode, string KeyText, string disText,
                string key, string oldKey, bool isDisplay, string function)
        {
            // Returns true only after a matching entry has been rewritten; an exception during the
            // scan is swallowed and returns the value blTemp held at that point.
            bool blTemp = false;
            try
            {
                // A match needs both the function name on the entry's first child and the old key,
                // so an entry already moved to G no longer matches and a second run changes
                // nothing.
                XmlNode objTempNode = null;
                //查询指定的快捷方式
                for (int i = 0; i < objNode.ChildNodes.Count; i++)
                {
                    //得到N个节点
                    objTempNode = objNode.ChildNodes[i];
                    //节点下有且只有一个子节点 需要转向的功能
                    if (objTempNode.ChildNodes[0].Attributes["名称"].Value.Equals(function)
                        && objTempNode.Attributes["Key"].Value.Equals(oldKey))
                    {
                        // objNodeNew is the same node as objTempNode, not a copy, so the edits
                        // land directly in the document; Conditions keeps its current value.
                        XmlNode objNodeNew = objTempNode;
                        objNodeNew.Attributes["Ctrl"].Value = "Control"; ;
                        objNodeNew.Attributes["Alt"].Value = "";
                        objNodeNew.Attributes["KeyText"].Value = KeyText;
                        objNodeNew.Attributes["Text"].Value = disText;
                        objNodeNew.Attributes["Key"].Value = key;
                        if (isDisplay)
                        {
                            objNodeNew.Attributes["IsDisplay"].Value = "True";
                        }
                        else
                        {
                            objNodeNew.Attributes["IsDisplay"].Value = "False";
                        }
                        //FunGroup
                        objNodeNew.ChildNodes[0].Attributes["名称"].Value = function;
                        objNodeNew.ChildNodes[0].Attributes["内部命令"].Value = "True";
                        blTemp = true;
                        break;
                    }
                }
            }
            catch { }
            return blTemp;
        }
        /// <summary>
        /// 创建快捷方式
        /// </summary>
        private bool CreateShortcutKey(XmlNode objNode, string KeyText, string disText,
            string key, bool isDisplay, string function, string conditions)
        {
            // Scans the entries once: a match on the function name at any position stops the scan
            // with no change, and reaching the last entry without a match appends a clone of that
            // last entry carrying the new values; with no entries the loop never runs and false is
            // returned.
            XmlNode objTempNode = null;
            bool blTemp = false;
            try
            {
                for (int i = 0; i < objNode.ChildNodes.Count; i++)
                {
                    objTempNode = objNode.ChildNodes[i];
                    if (objTempNode.ChildNodes[0].Attributes["名称"].Value.Equals(function))
                    {
                        break;
                    }
                    // The insert is triggered only at the last index, by which point every earlier
                    // entry has failed the name check; with 5 entries, for example, the clone is
                    // made at i = 4.
                    if (i.Equals(objNode.ChildNodes.Count - 1))
                    {
                        // Cloning the last entry gives the new node the same attribute set and
                        // first child, which the assignments below rely on, because each attribute
                        // they set must already exist there.
                        XmlNode objNodeNew = objTempNode.Clone();
                        objNodeNew.Attributes["Ctrl"].Value = "Control"; ;
                        objNodeNew.Attributes["Alt"].Value = "";
                        objNodeNew.Attributes["KeyText"].Value = KeyText;
                        objNodeNew.Attributes["Text"].Value = disText;
                        // Conditions is overwritten here, and Operator passes an empty string.
                        objNodeNew.Attributes["Conditions"].Value = conditions;
                        objNodeNew.Attributes["Key"].Value = key;
                        if (isDisplay)
                        {
                            objNodeNew.Attributes["IsDisplay"].Value = "True";
                        }
                        else
                        {
                            objNodeNew.Attributes["IsDisplay"].Value = "False";
                        }
                        //FunGroup
                        objNodeNew.ChildNodes[0].Attributes["名称"].Value = function;
                        objNodeNew.ChildNodes[0].Attributes["内部命令"].Value = "True";
                        objNode.AppendChild(objNodeNew);
                        blTemp = true;
                        break;
                    }
                }
            }
            catch { }
            return blTemp;
        }
    }
}
