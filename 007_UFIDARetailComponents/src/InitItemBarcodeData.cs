/*
 * Looks up a single reference record, such as an item found by barcode, and captures it as the
 * result. It loads a reference template XML, then queries through the template's parsers, the
 * standard reference query or a custom SQL. InitData drives the flow: it caches the template per
 * template ID and tries RefParserManager first. If no parser handles the filter, it falls back to
 * CallDataAccess, which pages either the standard query or a custom SQL that AddWhereToSQL extends
 * with a LIKE filter. Only when exactly one row comes back does it mark that row, append its
 * columns to the template document and fill RefID, RefNo and RefName from the AssignValue rules.
 * All state is static, so every caller shares one template, parser manager and result, and
 * ResultXml and the Ref fields describe the last single match.
 */
using System;
using System.Data;
using System.Xml;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using System.Text.RegularExpressions;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.Components
{
    public class InitItemBarcodeData
    {
        //属性
        //必须属性 
        public static string ResultXml
        {
            get
            {
                // Serializes the whole current template, including the field elements appended for
                // single matches; these stay in the document until a different template ID causes
                // a reload.
                return templateDocument.OuterXml;
            }
        }

        /// <summary>
        /// Separates several field names in an AssignValue Value attribute, e.g. "code,name".
        /// </summary>
        private const string REF_FILE_SPLITE = ",";
        /// <summary>
        /// Joins the values of several fields for display; CallDataAccess also cuts an incoming key
        /// at its first occurrence.
        /// </summary>
        private const string DISPLAY_SPLITE = " - ";
        private const string ICO_FILE_DAKAI = "打开";
        private const string ICO_FILE_FENZU = "分组";
        /// <summary>
        /// Current reference template, replaced when the template changes and also used as the
        /// owner document for result elements.
        /// </summary>
        private static XmlDocument templateDocument;
        /// <summary>
        /// AssignValue element of the current template, cached together with it and read by
        /// SetAssignValue.
        /// </summary>
        private static XmlElement xeAssignValue; //返回值赋值部分
 
        /// <summary>
        /// ID of the loaded template; InitData reloads only when the requested ID differs, and
        /// clears it after an XmlException so the next call reloads.
        /// </summary>
        private static string oldTemplateID;

        private static RefParserManager oRefMgr;        //解析器管理类
 

        //界面功能属性
        private static int PageSize = 20;                  //每页几条记录
        /// <summary>
        /// PageSize and PageNumber are private and never assigned in this class, so every
        /// data-access lookup asks for the first page of 20 rows.
        /// </summary>
        private static int PageNumber = 1;                  //当前页码
 
       
        //其他属性

        private static string LeftMark = "";            //返回的数据开头左标记
        private static string RightMark = "";           //返回的数据结尾右标记
        /// <summary>
        /// RefID, RefNo and RefName hold the last single match; they keep their previous values
        /// when a lookup finds zero or several rows.
        /// </summary>
        public static string RefID = "";                 //返回的数据
        public static string RefNo = "";            //返回的参照显示的编码
        public static string RefName = "";                  //返回的参照显示的名称
        public static bool IsExclude = false;             //是否取反  
 

        /// <summary>
        /// Runs once before first use; the empty document and parser manager created here are
        /// shared by all later calls.
        /// </summary>
        static InitItemBarcodeData()
        {
            templateDocument = null;

            xeAssignValue = null;

            oRefMgr = null;

            templateDocument = new XmlDocument();

            oRefMgr = new RefParserManager();
        }           

        /// <summary>
        /// 获取参照的数据
        /// </summary>
        /// <param name="templateID"></param>
        /// <param name="customWhereCondition"></param>
        /// <param name="customSQL"></param>
        /// <param name="itemFilter"></param>
        public static DataSet InitData(string templateID, string parserParentCondition, string parentCondition, string customWhereCondition, string customSQL, string itemFilter)
        {
            // Only XmlException is caught here; other exceptions reach the caller.
            try
            {
                DataSet dsDataSource = null;
                string sReferConnectString;

                // Template, parsers and AssignValue are reloaded only when the template ID
                // changes; otherwise the cached ones are reused.
                if (oldTemplateID != templateID)
                {
                    string fileFullName = SysPara.GetSysPara("DataPath") + "\\xml\\Refer\\" + templateID + ".xml";

                    templateDocument = Tools.LoadXml(fileFullName, true);  //重新加载新参照模板

                    oRefMgr.LoadParsers(templateDocument); //加载解析器

                    // An optional ConfigDocument node names a handler that receives the loaded
                    // template and returns the document to use instead.
                    XmlNode xeConfig = templateDocument.DocumentElement.SelectSingleNode("ConfigDocument");
                    if (xeConfig != null)
                    {
                        XmlDocument oTemp = HandleEventHelper.CallMethod(xeConfig, new object[1] { templateDocument }) as XmlDocument;
                        if (oTemp == null)
                        {
                            // oldTemplateID is not updated on this path, so the next call with the
                            // same ID tries the whole load again.
                            Logger.WriteLine("InitItemBarcodeData.InitData error:" + UFIDA_Retail_Components.RES_STR_INFO_0224);
                            return null;
                        }
                        else
                        {
                            templateDocument = oTemp;
                        }

                    }

                    xeAssignValue = (XmlElement)templateDocument.DocumentElement.SelectSingleNode("AssignValue");

                    oldTemplateID = templateID;
                }

                // Passed to CallDataAccess as the template name for the standard reference query.
                sReferConnectString = templateDocument.DocumentElement.GetAttribute("DataSourceLink");

                bool bParserUsed = false; //解析器是否被使用

                if (oRefMgr.IsParserDefined)
                {
                    string sParserError = "";

                    oRefMgr.ConnectString = SysPara.GetSysPara("SysConn").ToString();
                    oRefMgr.TemplateID = templateID;
                    // A non-empty parser-specific condition overrides the general parent condition
                    // for the parsers only; CallDataAccess always receives parentCondition.
                    if (parserParentCondition == string.Empty)
                    {
                        oRefMgr.ParentCondition = parentCondition;
                    }
                    else
                    {
                        oRefMgr.ParentCondition = parserParentCondition;
                    }

                    DataSet ds = null;

                    // Parse reports whether any parser handled the filter; its error text is not
                    // checked, and a false result falls through to the data-access query.
                    bParserUsed = oRefMgr.Parse(itemFilter, out ds, out sParserError);

                    if (bParserUsed)
                    {
                        dsDataSource = ds;
                    }
                }
                
              	
                if (!bParserUsed)
                {
                    string sMessage = "";

                    dsDataSource = CallDataAccess(itemFilter,
                                                  PageSize,
                                                  PageNumber,
                                                  parentCondition,
                                                  customWhereCondition,
                                                  customSQL,
                                                  sReferConnectString,
                                                  ref sMessage);
                     
                    // Error text from the data-access path aborts with null; a null data set
                    // without a message also ends in null below.
                    if (!string.IsNullOrEmpty(sMessage))
                    {
                        Logger.WriteLine("InitItemBarcodeData.InitData error:" + sMessage);
                        return null;
                    }                                    
                }

                // Only an exact single match becomes the result, e.g. a barcode that hits one
                // item; zero or several rows return null and leave the Ref fields untouched.
                if (dsDataSource != null && dsDataSource.Tables[ApplicationConstraints.DetailTableName].Rows.Count == 1)
                {
                    // CheckRow runs first so that the selection column's true value is among the
                    // columns copied into the template.
                    CheckRow(dsDataSource);
                    SetResultForSingleSelect(dsDataSource, 0, xeAssignValue);
                    return dsDataSource;
                }
            }
            catch (XmlException e)
            {
                UFIDA.Retail.Utility.Logger.WriteLine("InitItemBarcodeData.InitData error:" + e.ToString() );
                oldTemplateID = null;
                return null;
            }
            return null;
        }

        /// <summary>
        /// 在单选的情况下，根据单选的结果获取赋值信息，并构造返回值
        /// 用到的成员变量：templateDocument,xeAssignValue
        /// 赋值的成员变量：RefID,RefNo,RefName
        /// </summary>
        /// <param name="dsDataSource"></param>
        /// <param name="Index"></param>
        /// <param name="xeAssignValue"></param> 
        private static void SetResultForSingleSelect(DataSet dsDataSource, int Index, XmlElement xeAssignValue)
        {
            // Guards an empty detail table; Index itself is not checked against the row count.
            if (dsDataSource.Tables[ApplicationConstraints.DetailTableName].Rows.Count == 0)
            {
                return;
            }

            // Each column of the chosen row becomes a child of the template root named after the
            // column, e.g. <code>A01</code>, which ResultXml then exposes.
            foreach (DataColumn col in dsDataSource.Tables[ApplicationConstraints.DetailTableName].Columns)
            {
                XmlElement xeField = templateDocument.CreateElement(col.ColumnName);
                xeField.InnerText = dsDataSource.Tables[ApplicationConstraints.DetailTableName].Rows[Index][col.ColumnName].ToString();
                templateDocument.DocumentElement.AppendChild(xeField);
            }


            SetAssignValue(dsDataSource.Tables[ApplicationConstraints.DetailTableName].Rows[Index], xeAssignValue);
        }

        /// <summary>
        /// 赋值
        /// </summary>
        /// <param name="CurrentDataRow"></param>
        /// <param name="xeAssignValue"></param>
        private static void SetAssignValue(DataRow CurrentDataRow, XmlElement xeAssignValue)
        {
            if (CurrentDataRow == null)
            {
                return;
            }

            // Every child is cast to XmlElement, so AssignValue must hold only elements; if two
            // entries share a Type, the later one wins.
            foreach (XmlElement xeValue in xeAssignValue.ChildNodes)
            {
                string sValue = xeValue.GetAttribute("Value").ToString();

                // Type is matched case-insensitively; entries of any other type are skipped.
                switch (xeValue.GetAttribute("Type").ToLower())
                {
                    case "name":
                        RefName = getFieldValue(CurrentDataRow, sValue);
                        break;
                    case "no":
                        RefNo =  getFieldValue(CurrentDataRow, sValue);
                        break;
                    case "id":
                        // The ID value is wrapped between LeftMark and RightMark.
                        RefID =  LeftMark + getFieldValue(CurrentDataRow, sValue) + RightMark;
                        break;
                    default:
                        continue;
                }
            }
        }

        /// <summary>
        /// 根据字段名的配置，从DataRow的数据中获取该字段的值
        /// </summary>
        /// <param name="drData"></param>
        /// <param name="strFieldName"></param>
        /// <returns></returns>
        private static string getFieldValue(DataRow drData, string strFieldName)
        {
            try
            {
                string strFieldValue = string.Empty;
                // Empty pieces are dropped, so "code,,name" still yields two names, and an empty
                // string yields none and returns an empty value.
                string[] strFieldNameArray = strFieldName.Split(new string[] { REF_FILE_SPLITE }, StringSplitOptions.RemoveEmptyEntries);

                // A single name indexes the row with the whole original string, so a missing
                // column throws and the catch returns an empty string; with several names, missing
                // columns are skipped instead.
                if (strFieldNameArray.Length == 1)
                {
                    strFieldValue = Tools.GetStringColumnValue(drData[strFieldName]);
                }
                else
                {
                    // Values are joined with DISPLAY_SPLITE, e.g. code A01 and name Pen give "A01
                    // - Pen"; while the collected value is still empty, the next one is taken
                    // without a separator.
                    foreach (string tempName in strFieldNameArray)
                    {
                        if (drData.Table.Columns.Contains(tempName))
                        {
                            if (string.IsNullOrEmpty(strFieldValue))
                            {
                                strFieldValue = Tools.GetStringColumnValue(drData[tempName]);
                            }
                            else
                            {
                                strFieldValue += DISPLAY_SPLITE + Tools.GetStringColumnValue(drData[tempName]);
                            }
                        }
                    }
                }
                return strFieldValue;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(string.Format("UFIDA.Retail.Components.frmSelect.getFieldValue: {0}", ex.Message));
                return string.Empty;
            }
        }

        /// <summary>
        /// 只拼接模板中未隐藏字段的值
        /// </summary>
        /// <param name="drData"></param>
        /// <param name="strFieldName"></param>
        /// <returns></returns>
        private static string getFieldValueSpecial(DataRow drData, string strFieldName)
        {
            try
            {
                string strFieldValue = string.Empty;
                string[] strFieldNameArray = strFieldName.Split(new string[] { REF_FILE_SPLITE }, StringSplitOptions.RemoveEmptyEntries);

                if (strFieldNameArray.Length == 1)
                {
                    strFieldValue = Tools.GetStringColumnValue(drData[strFieldName]);
                }
                else
                {
                    foreach (string tempName in strFieldNameArray)
                    {
                        if (drData.Table.Columns.Contains(tempName))
                        {
                            // Only columns that have a grid field in the template, are not marked
                            // Hidden and are not hidden according to UltraGridQuery contribute to
                            // the joined value.
                            XmlElement xeTempField = (XmlElement)templateDocument.DocumentElement.SelectSingleNode(string.Format("Grid/Field[@MappingName='{0}']", tempName));

                            if (xeTempField != null && !Tools.GetBoolAttribute(xeTempField, "Hidden") && !new UltraGridQuery().IsFieldHidden(xeTempField))
                            {
                                if (string.IsNullOrEmpty(strFieldValue))
                                {
                                    strFieldValue = Tools.GetStringColumnValue(drData[tempName]);
                                }
                                else
                                {
                                    strFieldValue += DISPLAY_SPLITE + Tools.GetStringColumnValue(drData[tempName]);
                                }
                            }
                        }
                    }
                }
                return strFieldValue;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(string.Format("UFIDA.Retail.Components.frmSelect.getFieldValueSpecial: {0}", ex.Message));
                return string.Empty;
            }
        }
        /// <summary>
        /// 调用数据访问的接口获取参照数据
        /// </summary>
        /// <param name="keyValue"></param>
        /// <param name="pageSize"></param>
        /// <param name="pageIndex"></param>
        /// <param name="customWhereCondition"></param>
        /// <param name="customSQL"></param>
        /// <param name="referTemplate"></param>
        /// <param name="error"></param>
        private static DataSet CallDataAccess(string keyValue, int pageSize, int pageIndex, string parentCondition, string customWhereCondition, string customSQL, string referTemplate, ref string error)
        {
            DataSet ds = new DataSet();

            // A display string such as "A01 - Pen" is cut back to its first part "A01" before it
            // is used as the key.
            if (keyValue.Contains(DISPLAY_SPLITE))
            {
                keyValue = keyValue.Split(new string[] { DISPLAY_SPLITE }, StringSplitOptions.RemoveEmptyEntries)[0];
            }

            // Without custom SQL the request goes to SQLSource.GetReferData as attributes of a
            // Data element, and that call fills ds.
            if (string.IsNullOrEmpty(customSQL))
            {
                XmlDocument xmlInput = new XmlDocument();
                xmlInput.LoadXml("<Data/>");

                xmlInput.DocumentElement.SetAttribute("TemplateName", referTemplate);
                xmlInput.DocumentElement.SetAttribute("KeyValue", keyValue);
                xmlInput.DocumentElement.SetAttribute("PageSize", pageSize.ToString());
                xmlInput.DocumentElement.SetAttribute("PageIndex", pageIndex.ToString());
                xmlInput.DocumentElement.SetAttribute("ParentCondition", parentCondition);
                xmlInput.DocumentElement.SetAttribute("CustomWhereCondition", customWhereCondition);

                string sError;
                SQLSource _SQLSource = new SQLSource(SysPara.GetSysPara("SysConn").ToString());

                _SQLSource.GetReferData(xmlInput.DocumentElement.OuterXml, ds, out sError);

                if (!string.IsNullOrEmpty(sError))
                {
                    error = sError;
                    Logger.WriteLine("InitItemBarcodeData.CallDataAccess error:" + sError);
                    return null;
                }
            }
            else//执行SQL
            {
                try
                {
                    string sql = AddWhereToSQL(keyValue, referTemplate, customSQL);

                    // The count query keeps everything from the first FROM and drops the last
                    // ORDER BY, e.g. "SELECT a FROM t WHERE b ORDER BY a" becomes "SELECT COUNT(*)
                    // FROM t WHERE b ".
                    string sqlCount = "SELECT COUNT(*) " + sql.Substring(sql.ToUpper().IndexOf("FROM"));

                    if (sqlCount.ToUpper().LastIndexOf("ORDER BY") > 0)
                    {
                        sqlCount = sqlCount.Substring(0, sqlCount.ToUpper().LastIndexOf("ORDER BY"));
                    }

                    object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sqlCount);

                    int number = Tools.GetIntColumnValue(obj);

                    // With no rows counted, the full query is still run and all paging properties
                    // are set to zero.
                    if (number <= 0)
                    {
                        SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text, sql, ds, ApplicationConstraints.DetailTableName);

                        ds.ExtendedProperties.Clear();

                        ds.ExtendedProperties.Add("TotalPage", "0");

                        ds.ExtendedProperties.Add("PageNum", "0");

                        ds.ExtendedProperties.Add("TotalRecord", "0");

                    }
                    else
                    {
                        // Example with 45 rows and page size 20: totalPage is 45/20 = 2 plus one
                        // for the remainder, giving 3; a request for page 5 gives start 80 > 45,
                        // so the page drops to 3 and start becomes 40.
                        int start = pageSize * (pageIndex - 1);

                        int totalPage = number / pageSize;

                        if ((number % pageSize) != 0)
                        {
                            totalPage++;
                        }

                        if (start > number)
                        {
                            pageIndex = totalPage;
                        }

                        start = (pageIndex - 1) * pageSize;

                        // TOP fetches every row up to the end of the requested page (page 3 of 20
                        // gives TOP 60), and the start and pageSize arguments pick that page out;
                        // the text after the first SELECT is kept as is.
                        string topSql = string.Format("SELECT TOP {0} {1} ", (pageIndex * pageSize),
                        sql.Substring(sql.ToUpper().IndexOf("SELECT") + "SELECT ".Length));

                        SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text, topSql, ds, ApplicationConstraints.DetailTableName, start, pageSize);

                        ds.ExtendedProperties.Clear();

                        // Paging totals travel back to the caller as strings in
                        // ExtendedProperties.
                        ds.ExtendedProperties.Add("TotalPage", totalPage.ToString());

                        ds.ExtendedProperties.Add("PageNum", pageIndex.ToString());

                        ds.ExtendedProperties.Add("TotalRecord", number.ToString());
                    }
                }
                catch (Exception ex)
                {
                    // Failures here are logged without setting error, so InitData ends with null
                    // just as for no match.
                    Logger.WriteLine(ex.Message);
                    return null;
                }
            }

            return ds;
        }

        /// <summary>
        /// 选中第一行
        /// </summary>
        /// <param name="ds"></param>
        private static void CheckRow(DataSet ds)
        {
            // Returns quietly when there is no detail table or no selection column; it assumes at
            // least one row, which InitData ensures by calling it only for a single match.
            if (ds == null)
            {
                return;
            }

            if (ds.Tables.Count == 0)
            {
                return;
            }

            DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];

            if (dt == null)
            {
                return;
            }

            if (dt.Columns[ApplicationConstraints.SelectColumnName] == null)
            {
                return;
            }

            dt.Rows[0][ApplicationConstraints.SelectColumnName] = true;
        }

        /// <summary>
        /// 如果已定义过滤条件，则在SQL中拼接Where部分
        /// </summary>
        /// <param name="strWhere"></param>
        /// <param name="referTemplate"></param>
        /// <param name="customSQL"></param>
        /// <returns></returns>
        private static string AddWhereToSQL(string strWhere, string referTemplate, string customSQL)
        {
            try
            {
                string strSqlResult = string.Empty;

                // With no custom SQL or no key, the custom SQL is returned unchanged.
                if (string.IsNullOrEmpty(customSQL) || string.IsNullOrEmpty(strWhere))
                {
                    return customSQL;
                }

                // ReferSets rows flagged fbitFilter=1 for this template name list the fields the
                // key may be matched against.
                string strSql = string.Format("SELECT * FROM ReferSets WHERE fchrReferName='{0}' AND fbitFilter=1", (referTemplate ?? string.Empty).Replace("'", "''"));
                DataTable dtRefer = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                if (dtRefer != null && dtRefer.Rows.Count > 0)
                {
                    string CustomWhere = string.Empty;
                    string safeWhere = strWhere.Replace("'", "''");
                    // strSelect spans from the first SELECT to the first FROM and serves as a
                    // plain substring check of which filter fields the query selects.
                    string strSelect = customSQL.Substring(customSQL.ToUpper().IndexOf("SELECT"), customSQL.ToUpper().IndexOf("FROM") - customSQL.ToUpper().IndexOf("SELECT"));
                    foreach (DataRow dr in dtRefer.Rows)
                    {
                        if (strSelect.Contains(Tools.GetStringColumnValue(dr["fchrFieldName"])))
                        {
                            // Fields named fchritemcdef plus one or two digits take part only when
                            // the system parameter named by the matched text is true; other fields
                            // always take part.
                            Regex reg = new Regex(@"fchritemcdef\d{1,2}", RegexOptions.IgnoreCase);
                            Match mth = reg.Match(Tools.GetStringColumnValue(dr["fchrFieldName"]));
                            if (!mth.Success || Tools.GetBoolSysPara(mth.Value))
                            {
                                // Conditions are joined with OR, e.g. fields code and name with
                                // key 6901 give code LIKE '%6901%' OR name LIKE '%6901%'.
                                CustomWhere += string.Format("{0} {1} LIKE '%{2}%'", CustomWhere == string.Empty ? "" : " OR ", Tools.GetStringColumnValue(dr["fchrFieldName"]), safeWhere);
                            }
                        }
                    }
                    // With an existing WHERE, the OR group is added with AND, before the last
                    // ORDER BY if there is one; the test is a substring check on the lowered text.
                    if (customSQL.ToLower().Contains("where"))
                    {
                        if (customSQL.ToLower().Contains("order by"))
                        {
                            int index = customSQL.ToLower().LastIndexOf("order by");
                            strSqlResult = string.Format("{0} AND ({1}) {2}", customSQL.Substring(0, index), CustomWhere, customSQL.Substring(index));
                        }
                        else
                        {
                            strSqlResult = string.Format("{0} AND ({1})", customSQL, CustomWhere);
                        }
                    }
                    else
                    {
                        strSqlResult = string.Format("{0} Where ({1})", customSQL, CustomWhere);
                    }
                    return strSqlResult;
                }
                else
                {
                    return customSQL;
                }
            }
            catch (Exception ex)
            {
                // On any exception the custom SQL is returned without the filter.
                Logger.WriteLine(string.Format("UFIDA.Retail.Components.frmSelect.AddWhereToSQL {0}", ex.Message));
                return customSQL;
            }
        }
    }
}
