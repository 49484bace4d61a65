/*
 * Converts a grid configuration XML into a list of field collections: one per Band element, or a
 * single collection for the root when there are no Band elements. Each field's visibility is
 * decided by Hidden rules that are checked against system parameters, filter values in the query
 * XML, or the result of a SQL scalar. With multi-select, a boolean selection column is added to
 * the first collection. All of this is built once in the four-argument constructor. The
 * parameterless constructor leaves the list empty.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Data;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// UltraGrid 查询类
    /// </summary>
    public class UltraGridQuery
    {
        private bool multiSelect;
        private bool showSelectColumn;

        private string configXml = string.Empty;

        private string queryXml = string.Empty;

        private List<UltraGridFieldCollection> listBands = new List<UltraGridFieldCollection>();

        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="configXml"></param>
        /// <param name="queryXml"></param>
        /// <param name="multiSelect"></param>
        /// <param name="showSelectColumn"></param>
        public UltraGridQuery(string configXml, string queryXml, bool multiSelect, bool showSelectColumn)
        {
            this.configXml = configXml;
            this.queryXml = queryXml;
            this.multiSelect = multiSelect;
            this.showSelectColumn = showSelectColumn;
            BuildmUltraGridFieldList();
        }

        /// <summary>
        /// 空构造函数
        /// </summary>
        public UltraGridQuery()
        {
            
        }

        public string ConfigXml
        {
            get { return configXml; }
        }

        /// <summary>
        /// The setter replaces the whole list. The build adds to whatever list is current at that
        /// moment.
        /// </summary>
        public List<UltraGridFieldCollection> BandsList
        {
            get { return listBands; }
            set { listBands = value; }
        }

        private void BuildmUltraGridFieldList()
        {
            XmlDocument configxmldoc = new XmlDocument();
            configxmldoc.LoadXml(configXml);
            // The configuration text must start directly with its root element. Otherwise
            // FirstChild is not an element and the cast yields null.
            XmlElement docelement = configxmldoc.FirstChild as XmlElement;
            // Matches only Band elements that are direct children of the root.
            XmlNodeList bandnodelist = docelement.SelectNodes("Band");
            if (bandnodelist != null && bandnodelist.Count > 0)
            {
                foreach (XmlNode bandnode in bandnodelist)
                {
                    GetUltraFields(bandnode);
                }
            }
            else
            {
                GetUltraFields(docelement);
            }
            // Both branches above add at least one collection, so index 0 exists. The selection
            // column goes after the configured fields of the first band. It is hidden unless
            // showSelectColumn is set.
            if (multiSelect)
            {
                UltraGridField field = new UltraGridField();
                field.MappingName = ApplicationConstraints.SelectColumnName;
                field.Caption = UFIDA_Retail_Components.RES_STR_INFO_0206;
                field.Align = "C";
                field.Width = 60;
                //设置该列为复选框
                field.DataType = typeof(bool);
                field.AllowEdit = false;
                field.AllowColLock = true;
                field.ColLockState = true;
                if (showSelectColumn)
                {
                    field.Hidden = false;
                }
                else
                {
                    field.Hidden = true;
                }
                BandsList[0].Add(field);
            }
        }

        /// <summary>
        /// 获取表字段
        /// </summary>
        /// <param name="xmlNode"></param>
        /// <returns></returns>
        private void GetUltraFields(XmlNode xmlNode)
        {
            UltraGridFieldCollection fields = new UltraGridFieldCollection();
            fields.PrimaryKey = Tools.GetStringAttribute(xmlNode as XmlElement, "PrimaryKey");
            fields.PrimaryKey = Tools.GetStringAttribute(xmlNode as XmlElement, "PrimaryKey");
            fields.ForeignKey = Tools.GetStringAttribute(xmlNode as XmlElement, "ForeignKey");
            fields.TableName = Tools.GetStringAttribute(xmlNode as XmlElement, "TableName");

            // Every child node is cast to XmlElement, so the children must all be elements. A
            // comment or text node throws InvalidCastException.
            foreach (XmlElement columnelement in xmlNode.ChildNodes)
            {
                if (columnelement.Name == "Field")
                {
                    // Hidden rules can only force a field to hidden; they never unhide one that
                    // the field's own definition hides. A non-null caption from UltraGridHelper
                    // replaces the field's caption.
                    UltraGridField field = new UltraGridField(columnelement);
                    bool ishide = IsFieldHidden(columnelement);
                    if (ishide) { field.Hidden = true; }
                    string caption = UltraGridHelper.GetCaption(columnelement);

                    if (caption != null)
                    {
                        field.Caption = caption;
                    }
                    fields.Add(field);
                }
            }
            BandsList.Add(fields);
        }


        /// <summary>
        /// GetElementsByTagName searches all descendants, not only direct children. Rules are read
        /// in document order, and the first one that hides returns true. SYSPARA and QUERY rules
        /// that do not hide pass on to the next rule. A SQL rule decides at once either way. Any
        /// other Type is skipped. The Value attribute takes priority over ParameterName.
        /// </summary>
        public bool IsFieldHidden(XmlElement node)
        {
            XmlNodeList hideNodes;
            hideNodes = node.GetElementsByTagName("Hidden");
            if (hideNodes.Count == 0)
            {
                return false;
            }
            else
            {
                foreach (XmlElement hideNode in hideNodes)
                {
                    if (hideNode == null)
                    {
                        return false;
                    }
                    else
                    {
                        string strType = Tools.GetStringAttribute(hideNode, "Type");
                        string strValue;
                        if (hideNode.HasAttribute("Value"))
                        {
                            strValue = Tools.GetStringAttribute(hideNode, "Value");
                        }
                        else
                        {
                            strValue = Tools.GetStringAttribute(hideNode, "ParameterName");
                        }
                        switch (strType.ToUpper())
                        {
                            case "SYSPARA":
                                //系统参数逻辑
                                if (!SysPara.ExecuteParamLogic(strValue))
                                {
                                    return true;
                                }
                                break;
                            case "QUERY":
                                //用户查询语句逻辑
                                if (IsHideFromQueryXml(hideNode))
                                {
                                    return true;
                                }
                                break;
                            case "SQL":
                                try
                                {

                                    // A null scalar hides the field. Any other result is converted
                                    // to a bool and returned. Any exception is logged and hides
                                    // the field.
                                    object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strValue);
                                    if (obj == null)
                                    {
                                        return true;
                                    }
                                    bool isHide = Tools.GetBoolColumnValue(obj);
                                    return isHide;
                                }
                                catch (Exception ex)
                                {
                                    Logger.WriteLine(ex.Message);
                                    return true;
                                }
                        }
                    }
                }
            }
            return false;
        }

        private bool IsHideFromQueryXml(XmlElement hidNode)
        {
            // Field, Operator and Value must all be present; a missing one throws. The operator is
            // compared in lower case, so "NOT CONTAIN" also matches. Any unlisted operator, "="
            // included, tests for string equality.
            string strFieldName = hidNode.Attributes["Field"].Value;
            string strOperator = hidNode.Attributes["Operator"].Value;
            string strValue = hidNode.Attributes["Value"].Value;
            string strFieldValue = GetQueryFieldValue(strFieldName);
            switch (strOperator.ToLower())
            {
                case ">":
                    return Convert.ToDouble(strFieldValue) > Convert.ToDouble(strValue);
                case "<":
                    return Convert.ToDouble(strFieldValue) < Convert.ToDouble(strValue);
                case "<=":
                    return Convert.ToDouble(strFieldValue) <= Convert.ToDouble(strValue);
                case ">=":
                    return Convert.ToDouble(strFieldValue) >= Convert.ToDouble(strValue);
                case "not contain":
                    // An absent filter value hides the field under "not contain".
                    if (strFieldValue == null)
                    {
                        return true;
                    }
                    return !(strFieldValue.Contains(strValue));
                default:
                    return strFieldValue == strValue;
            }
        }

        /// <summary>
        /// 获取某字段的值
        /// </summary>
        /// <param name="filedName"></param>
        /// <returns></returns>
        private string GetQueryFieldValue(string filedName)
        {
            // The query XML is parsed again on every call. The first MyFilter element anywhere in
            // the document whose Field attribute matches supplies its Value. Each MyFilter element
            // must carry a Field attribute. The method returns null when nothing matches.
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(queryXml);
            XmlNodeList filterList = xmlDoc.GetElementsByTagName("MyFilter");
            foreach (XmlNode node in filterList)
            {
                if (node.Attributes["Field"].Value == filedName)
                {
                    return node.Attributes["Value"].Value;
                }
            }
            return null;
        }

    }
}
