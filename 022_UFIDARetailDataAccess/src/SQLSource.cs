/*
 * Builds SQL text from lookup tables (SettleStyle, menu/authority, ReferSet/ReferSets,
 * VoucherSet/VoucherSets) and from XML requests, runs it through SqlAccess and hands back the
 * results as DataSets or XML strings. Each public method parses its XML input, reads configuration
 * rows, composes the query and fills a DataSet, while the string-returning overloads call the
 * DataSet overloads and serialise the result with GetXml, adding attributes to the root. The only
 * state shared between methods is the connection string set in the constructor. GetReferData
 * depends on SetPage for record counting and paging, and SetPage leaves TotalPage, PageNum and
 * TotalRecord in the DataSet's ExtendedProperties for the string overload to read.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using UFIDA.Retail.Utility;
using System.Xml;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.DataAccess
{
    /// <summary>
    /// SQL源
    /// </summary>
    public class SQLSource
    {
        /// <summary>
        /// 连接字符串
        /// </summary>
        private string strCnn;

        /// <summary>
        /// 构造方法
        /// </summary>
        /// <param name="strCnnString">连接字符串</param>
        public SQLSource(string strCnnString)
        {
            // Kept as given and passed to every SqlAccess call, so every method in the class works
            // against the same database.
            strCnn = strCnnString;
        }
		
		
		
		/// <summary>
        /// 获取结算方式
        /// </summary>
        /// <returns>结算方式</returns>
        public string GetSettleStyle()
        {
            string strSql;
            string strResult = string.Empty;
            bool bitDefault = false;
            bool bitCash = false;

            // Only settlement styles not flagged as unused take part in the check.
            strSql = "SELECT fchrSettleID,fbitDefault,fbitCash FROM SettleStyle WHERE fbitNoUsed=0";

            IDataReader reader = null;
            SqlConnection conn = null;
            try
            {
                conn = new SqlConnection(strCnn);
                reader = SqlAccess.ExecuteReader(strCnn, CommandType.Text, strSql);
                // With no active settlement style the method returns resource message 0017 at
                // once; the finally block below still closes the reader.
                if (!reader.Read())
                {
                    strResult = UFIDA_Retail_DataAccess.RES_STR_INFO_0017;
                    return strResult;
                }
                else
                {
                    // do-while because the first row was already consumed by the Read above, so
                    // the loop must process it before reading again.
                    do
                    {
                        // The two flags accumulate over all rows, so the default style and the
                        // cash style may be different rows; it is enough that each flag is set by
                        // some row.
                        if (Tools.GetBoolColumnValue(reader["fbitDefault"]))
                        {
                            bitDefault = true;
                        }
                        if (Tools.GetBoolColumnValue(reader["fbitCash"]))
                        {
                            bitCash = true;
                        }
                    }
                    while (reader.Read());
                }
            }
            catch
            {
                // Any exception from the query replaces the result with message 0018, and because
                // strResult is then non-empty the flag check below is skipped.
                strResult = UFIDA_Retail_DataAccess.RES_STR_INFO_0018;
            }
            finally
            {
                // Runs on the early return, on an exception and on normal completion alike.
                if (reader != null)
                {
                    reader.Close();
                }
                if (conn != null && conn.State != ConnectionState.Closed)
                {
                    SqlAccess.Close(conn);
                }

            }

            // Only reached with no earlier message: if no row was default or no row was cash,
            // message 0019 is returned. Example: row A default but not cash and row B cash but not
            // default set both flags, so the result stays empty.
            if (strResult == string.Empty)
            {
                if (!bitDefault || !bitCash)
                {
                    strResult = UFIDA_Retail_DataAccess.RES_STR_INFO_0019;
                }
            }

            // An empty string means the settlement styles passed every check; any other value is a
            // resource message.
            return strResult;
        }

        /// <summary>
        /// 获取某用户目录树
        /// </summary>
        /// <param name="strEmployeeID">用户ID</param>
        /// <param name="xmlMenu">菜单树</param>
        /// <remarks>此方法应该返回某操作员的菜单树，为了操作简便，暂时返回全部菜单树</remarks>
        public void GetMenuByEmployeeID(string strEmployeeID, out string xmlMenu)
        {
            DataSet ds = new DataSet();

            //array fchrmenuname,fchrtitle,fintgrade,fbitend,fchrsupername,fintindex
            string sql = "select case when fintgrade=0 then 'rootitem' else 'childitem' end as name,menu.fchrmenuname,fchrtitle,fintgrade,"
                + "case when fintgrade=0 then 'root' else (case when fbitend=1 then 'child' else 'folder' end) end as type,"
                + "fchrsupername,fintindex from menu inner join authority on menu.fchrmenuname=authority.fchrmenuname ";
            string subcommand;
            int i = 0;

            // The first query loads the menus that have an authority row into table root0; the
            // computed name column is later used as the XML element name (rootitem or childitem)
            // and type as the type attribute (root, child or folder).
            SqlAccess.FillDataset(strCnn, CommandType.Text, sql, ds, "root" + i.ToString());
            XmlDocument xmlmenu = new XmlDocument();

            xmlmenu.LoadXml("<root></root>");

            // Walks up the hierarchy one level per pass: parent names from the last fetched level
            // are gathered into an IN list, those parent menus are fetched into rootN, and any not
            // yet present are copied into root0. Example: a granted leaf C under B under root A
            // fetches B on the first pass and A on the second; A has no parent, so the third pass
            // breaks.
            while (ds.Tables["root" + i.ToString()].Rows.Count > 0)
            {
                subcommand = "";
                // Rows whose parent is null are top-level and add nothing to the next query;
                // duplicate parent names in the IN list are harmless.
                DataRow[] names = ds.Tables["root" + i.ToString()].Select("not fchrsupername is null");
                foreach (DataRow name in names)
                {
                    subcommand += subcommand == "" ? "" : ",";
                    subcommand += "'" + name["fchrsupername"] + "'";
                }

                // No parents left means the whole ancestor chain is already in root0.
                if (subcommand == "")
                {
                    break;
                }

                sql = "select case when fintgrade=0 then 'rootitem' else 'childitem' end as name,fchrmenuname,fchrtitle,fintgrade,"
                    + "case when fintgrade=0 then 'root' else (case when fbitend=1 then 'child' else 'folder' end) end as type,"
                    + "fchrsupername,fintindex from menu where fchrmenuname in (" + subcommand + ")";
                i++;
                SqlAccess.FillDataset(strCnn, CommandType.Text, sql, ds, "root" + i.ToString());
                foreach (DataRow dr in ds.Tables["root" + i.ToString()].Rows)
                {
                    // Copies a fetched parent into root0 only if no row with that menu name is
                    // already there, so a menu reached by several children appears once.
                    if (ds.Tables["root0"].Select("fchrmenuname='" + dr["fchrmenuname"].ToString() + "'").Length == 0)
                    {
                        ds.Tables["root0"].ImportRow(dr);
                    }
                }
            }

            // Rows are placed in fintindex order only. A child is appended to a parent found in
            // the XML built so far, so this order must put each parent before its children;
            // otherwise supermenu below is null and the append throws.
            DataRow[] menus = ds.Tables["root0"].Select("", "fintindex");

            foreach (DataRow dr in menus)
            {
                // The element name comes from the computed name column, so top-level items become
                // rootitem and all others childitem.
                XmlElement element = xmlmenu.CreateElement(dr["name"].ToString());
                XmlAttribute attrname = xmlmenu.CreateAttribute("name");
                attrname.InnerXml = dr["fchrmenuname"].ToString();
                element.Attributes.Append(attrname);

                XmlAttribute attrtitle = xmlmenu.CreateAttribute("title");
                attrtitle.InnerXml = dr["fchrtitle"].ToString();
                element.Attributes.Append(attrtitle);

                XmlAttribute attrtype = xmlmenu.CreateAttribute("type");
                attrtype.InnerXml = dr["type"].ToString();
                element.Attributes.Append(attrtype);

                // A null parent puts the item directly under the <root> element.
                if (dr.IsNull("fchrsupername"))
                {
                    xmlmenu.DocumentElement.AppendChild(element);
                }
                else
                {
                    XmlNode supermenu;
                    // Grade 1 items hang under the rootitem with the parent's name and deeper
                    // grades under a childitem; the cast requires fintgrade to hold an int.
                    if ((int)dr["fintgrade"] == 1)
                    {
                        supermenu = xmlmenu.DocumentElement.SelectSingleNode("//rootitem[@name='" + dr["fchrsupername"].ToString() + "']");
                    }
                    else
                    {
                        supermenu = xmlmenu.DocumentElement.SelectSingleNode("//childitem[@name='" + dr["fchrsupername"].ToString() + "']");
                    }
                    supermenu.AppendChild(element);
                }
            }

            // The whole document, starting with <root>, is returned as one XML string.
            xmlMenu = xmlmenu.InnerXml;
        }

        /// <summary>
        /// 设置分页
        /// </summary>
        /// <param name="dtSet">结果集</param>
        /// <param name="sql">SQL语句</param>
        /// <param name="tableName">表格名</param>
        /// <param name="pageIndex">当前页数</param>
        /// <param name="pageSize">页大小</param>
        /// <param name="bPaging">是否需要分页</param>
        private void SetPage(DataSet dtSet, string sql, string tableName, int pageIndex, int pageSize, bool bPaging)
        {
            string strCommandText = sql;
            string strTemp = "";

            // The count query replaces everything before the first "FROM" with SELECT COUNT(*).
            // The search is case-sensitive, so the SQL must use uppercase FROM, ORDER and GROUP
            // BY, and the first FROM must belong to the outer query.
            strCommandText = "SELECT COUNT(*) " + strCommandText.Substring(strCommandText.IndexOf("FROM"));
            // The ORDER and GROUP BY tails are cut so one total comes back. Example: "SELECT a AS
            // x FROM T WHERE w GROUP BY a ORDER BY a" becomes "SELECT COUNT(*) FROM T WHERE w ".
            if (strCommandText.IndexOf("ORDER") > 0)
            {
                strCommandText = strCommandText.Substring(0, strCommandText.IndexOf("ORDER"));
            }
            if (strCommandText.IndexOf("GROUP BY") > 0)
            {
                strCommandText = strCommandText.Substring(0, strCommandText.IndexOf("GROUP BY"));
            }

            // A table of the same name is removed before the fill. Relations and the constraints
            // of every table are cleared first, because DataTableCollection.Remove throws while
            // the table still takes part in them.
            if (dtSet.Tables.Contains(tableName))
            {
                dtSet.Relations.Clear();
                foreach (DataTable dt in dtSet.Tables)
                {
                    dt.Constraints.Clear();
                }
                dtSet.Tables.Remove(tableName);
            }

            int iRecords = 0;
            // The count is loaded into the target table name for a moment and dropped again before
            // the real data is filled.
            SqlAccess.FillDataset(strCnn, CommandType.Text, strCommandText, dtSet, tableName);
            try
            {
                // If the count cannot be read (no row, or a value Tools cannot convert), the error
                // is swallowed and iRecords stays 0, which leads to the empty-result branch.
                iRecords = Tools.GetIntColumnValue(dtSet.Tables[tableName].Rows[0][0]);
            }
            catch { }

            // With no records the original query still runs so the caller receives a table with
            // the right columns but no rows, and all three paging properties are set to "0".
            if (iRecords <= 0)
            {
                if (dtSet.Tables.Contains(tableName))
                {
                    dtSet.Relations.Clear();
                    foreach (DataTable dt in dtSet.Tables)
                    {
                        dt.Constraints.Clear();
                    }
                    dtSet.Tables.Remove(tableName);
                }

                SqlAccess.FillDataset(strCnn, CommandType.Text, sql, dtSet, tableName);

                dtSet.Tables[tableName].Rows.Clear();

                dtSet.ExtendedProperties.Clear();
                dtSet.ExtendedProperties.Add("TotalPage", "0");
                dtSet.ExtendedProperties.Add("PageNum", "0");
                dtSet.ExtendedProperties.Add("TotalRecord", "0");
                return;
            }

            if (dtSet.Tables.Contains(tableName))
            {
                dtSet.Relations.Clear();
                foreach (DataTable dt in dtSet.Tables)
                {
                    dt.Constraints.Clear();
                }
                dtSet.Tables.Remove(tableName);
            }

            strCommandText = sql;
            int beginindex, totalpage;
            if (bPaging)
            {
                // Page count is rounded up, and a page whose start lies past the last record is
                // clamped to the last page. Example: 45 records, page size 20, page 5 gives begin
                // 80 > 45, so the page becomes 3, begin 40, query TOP 60, and the start index 40
                // and size 20 are passed on. The page size must not be zero here, or the division
                // throws.
                beginindex = pageSize * (pageIndex - 1);
                totalpage = iRecords / pageSize;
                if ((iRecords % pageSize) != 0)
                {
                    totalpage++;
                }
                if (beginindex > iRecords)
                {
                    pageIndex = totalpage;
                }
                beginindex = (pageIndex - 1) * pageSize;
                // Drops the leading "SELECT " (seven characters), so sql must begin with exactly
                // that text for TOP n to be inserted in the right place.
                strTemp = strCommandText.Substring("SELECT ".Length);
                strCommandText = String.Format("SELECT TOP {0} {1} ", pageIndex * pageSize, strTemp);
                SqlAccess.FillDataset(strCnn, CommandType.Text, strCommandText, dtSet, tableName, beginindex, pageSize);

                dtSet.ExtendedProperties.Clear();
                dtSet.ExtendedProperties.Add("TotalPage", totalpage.ToString());
                dtSet.ExtendedProperties.Add("PageNum", pageIndex.ToString());
                dtSet.ExtendedProperties.Add("TotalRecord", iRecords.ToString());
            }
            else
            {
                // Removing and re-adding "SELECT " leaves the query unchanged; all rows are loaded
                // and reported as one page.
                strTemp = strCommandText.Substring("SELECT ".Length);
                strCommandText = String.Format("SELECT {0} ", strTemp);
                SqlAccess.FillDataset(strCnn, CommandType.Text, strCommandText, dtSet, tableName);

                dtSet.ExtendedProperties.Clear();
                dtSet.ExtendedProperties.Add("TotalPage", "1");
                dtSet.ExtendedProperties.Add("PageNum", "1");
                dtSet.ExtendedProperties.Add("TotalRecord", iRecords.ToString());
            }
        }

        /// <summary>
        /// Doubles single quotes, then adds LIKE wildcards by filter type: 1 gives "abc%", 2
        /// "%abc%", 3 "%abc", and any other type only escapes the quotes. Example: "O'K" with type
        /// 2 becomes "%O''K%". An empty string comes back unchanged, with no wildcards added.
        /// </summary>
        private string MakeFilterValue(string strValue, int intFilterType)
        {
            if (strValue != "")
            {

                strValue = strValue.Replace("'", "''");

                switch (intFilterType)
                {
                    case 1:
                        strValue = strValue + "%";
                        break;
                    case 2:
                        strValue = "%" + strValue + "%";
                        break;
                    case 3:
                        strValue = "%" + strValue;
                        break;

                }

            }
            return strValue;
        }

        /// <summary>
        /// 获取打印栏宽度
        /// </summary>
        /// <param name="strInput">XML格式输入字符串</param>
        /// <param name="strOutXml">输出XML字符串</param>
        /// <param name="strError">错误信息</param>
        public void GetPrintColumnWidth(string strInput, ref string strOutXml, ref string strError)
        {
            strError = "";
            strOutXml = "";

            XmlDocument xmldoc = new XmlDocument();
            xmldoc.LoadXml(strInput);
            XmlNode root = xmldoc.DocumentElement;
            // TemplateName must be present; GetNamedItem returns null otherwise, and the resulting
            // NullReferenceException is not caught below.
            string strnodename = root.Attributes.GetNamedItem("TemplateName").InnerXml;
            DataSet rst = new DataSet();

            string sql = "select * from refersets where fchrrefername='" + strnodename.Replace("'", "''") + "'";
            try
            {
                SqlAccess.FillDataset(strCnn, CommandType.Text, sql, rst, "referset");

                // Returns every refersets row for the template as DataSet XML. Only a SqlException
                // is turned into strError; any other exception reaches the caller.
                strOutXml = rst.GetXml();

            }
            catch (SqlException e)
            {
                strError = e.Message;

            }
        }

        /// <summary>
        /// 取数据对象
        /// </summary>
        /// <param name="strInput">XML格式输入字符串</param>
        /// <param name="rst">数据集</param>
        /// <param name="strError">错误信息</param>
        public void GetReferData(string strInput, DataSet rst, out string strError)
        {
            // Builds one SELECT from the ReferSet row (table, where, group, order, paging, child
            // query) and the ReferSets rows (one per output column with filter, operator and quote
            // marks). It adds the request's keyword, field and SQL filters, pages the result
            // through SetPage into the detail table, and can fill a child table from a second
            // query.
            strError = string.Empty;

            string[] strSplitStr;
            bool hasParam = false;
            bool bPaging = false;

            string sql, strDetailSql, strMasterSql;
            strMasterSql = string.Empty;
            strDetailSql = string.Empty;

            XmlDocument xmldoc = new XmlDocument();
            xmldoc.LoadXml(strInput);
            XmlElement root = xmldoc.DocumentElement;

            string strTemplateName = Tools.GetStringAttribute(root, "TemplateName");

            string strParentCondition = Tools.GetStringAttribute(root, "ParentCondition");
            if (strParentCondition == string.Empty)
            {
                // Defaulting to 1=1 lets the final WHERE always end with "AND (parent condition)"
                // without a special case.
                strParentCondition = "1=1";
            }

            string strKeyValue = Tools.GetStringAttribute(root, "KeyValue");
            // Page size and index only matter when the ReferSet row enables paging.
            int iPageSize = Tools.GetIntAttribute(root, "PageSize");  //每页的大小
            int iPageIndex = Tools.GetIntAttribute(root, "PageIndex"); //页号

            string strCustomWhereSql = Tools.GetStringAttribute(root, "CustomWhereCondition");//自定义sql

            // Keyword search skips a column whose name contains one of these names unless the
            // matching system parameter is on. Matching is by containment, so a field such as
            // fchrItemCDef12 also matches fchrItemCDef1 and is searched if either parameter is
            // set.
            string[] strIgnore = new string[]{
				"fchrItemCDef1",
				"fchrItemCDef2",
				"fchrItemCDef3",
				"fchrItemCDef4",
				"fchrItemCDef5",
				"fchrItemCDef6",
				"fchrItemCDef7",
				"fchrItemCDef8",
				"fchrItemCDef9",
				"fchrItemCDef10",
				"fchrItemCDef11",
				"fchrItemCDef12",
				"fchrItemCDef13",
				"fchrItemCDef14",
				"fchrItemCDef15",
				"fchrItemCDef16"
											};

            bool bitFilter = false;
            bool isSysPara = false;

            string strTableName = string.Empty;
            string strWhere = string.Empty;
            string strPrimaryKey = string.Empty;

            // One connection carries both readers below and is closed after the ReferSets loop.
            SqlConnection cn = new SqlConnection(strCnn);
            SqlAccess.Open(cn);

            sql = string.Format("SELECT * FROM ReferSet WHERE fchrReferName='{0}'", strTemplateName.Replace("'", "''"));

            IDataReader reader = SqlAccess.ExecuteReader(cn, CommandType.Text, sql);
            if (reader.Read())
            {
                strTableName = Tools.GetStringColumnValue(reader["fchrTableName"]);

                // A CustomWhereCondition in the request replaces the configured fchrWhere
                // completely instead of being added to it.
                if (string.IsNullOrEmpty(strCustomWhereSql))
                {
                    strWhere = Tools.GetStringColumnValue(reader["fchrWhere"]);
                }
                else
                {
                    strWhere = strCustomWhereSql;
                }
                string strGroupBy = Tools.GetStringColumnValue(reader["fchrGroupBy"]);
                // The keywords are added only to non-empty values, so a blank group or order adds
                // nothing to the final SQL.
                if (strGroupBy != string.Empty)
                {
                    strGroupBy = string.Format("GROUP BY {0}", strGroupBy);
                }
                string strOrderBy = Tools.GetStringColumnValue(reader["fchrOrderBy"]);
                if (strOrderBy != string.Empty)
                {
                    strOrderBy = string.Format("ORDER BY {0}", strOrderBy);
                }

                int intFilterType = Tools.GetIntColumnValue(reader["fintFilterType"]);
                // The wildcards wrap the whole KeyValue before it is split on commas below.
                // Example: "ab,cd" with type 2 becomes "%ab,cd%", giving the pieces "%ab" and
                // "cd%".
                if (intFilterType > 0)
                {
                    strKeyValue = MakeFilterValue(strKeyValue, intFilterType);
                }

                bPaging = Tools.GetBoolColumnValue(reader["fbitPaging"]);
                // The child query and the name of the table it fills are read here; both must be
                // set for the second fill at the end.
                strDetailSql = Tools.GetStringColumnValue(reader["fchrChildQuerySql1"]);
                strMasterSql = Tools.GetStringColumnValue(reader["fchrChildTableName1"]);
                strPrimaryKey = Tools.GetStringColumnValue(reader["fchrPrimaryKey"]);

                // The first reader must be closed before the same connection can run the ReferSets
                // reader.
                if ((reader != null) && (!reader.IsClosed))
                {
                    reader.Close();
                }

                sql = string.Format("SELECT * FROM ReferSets WHERE fchrReferName='{0}'", strTemplateName.Replace("'", "''"));

                IDataReader reader1 = SqlAccess.ExecuteReader(cn, CommandType.Text, sql);
                if (reader1.Read())
                {
                    StringBuilder strQ = new StringBuilder();
                    string strQCOMMA = string.Empty;
                    string strQLIKE = string.Empty;
                    string strQAND = string.Empty;
                    string strQIN = string.Empty;
                    string strItemName = string.Empty;
                    Hashtable table = new Hashtable();

                    // Where/Node elements are keyed by lowercased Name and hold the pair (Value,
                    // Value1); the first node for a name wins. Keys are later compared with each
                    // column's fchrDescription, not with its field name.
                    XmlNodeList Ns = root.SelectNodes("Where/Node");
                    foreach (XmlNode N in Ns)
                    {
                        var menu = (XmlElement)N;
                        string strFieldName = Tools.GetStringAttribute(menu, "Name").ToLower();
                        string[] objValue = new string[]
					{
						Tools.GetStringAttribute(menu, "Value"),
						Tools.GetStringAttribute(menu, "Value1")
					};

                        if (!table.ContainsKey(strFieldName))
                        {
                            table.Add(strFieldName, objValue);
                        }
                    }

                    // do-while because the first ReferSets row is already read. Each row adds
                    // "field AS description" to the select list, in row order.
                    do
                    {
                        strQ.AppendFormat("{0}{1} AS {2}", strQCOMMA, reader1["fchrFieldName"], reader1["fchrDescription"]);
                        if (strQCOMMA == string.Empty)
                        {
                            strQCOMMA = ",";
                        }

                        bitFilter = Tools.GetBoolColumnValue(reader1["fbitFilter"]);
                        // For each filterable column, every non-empty comma piece of the keyword
                        // adds "field LIKE 'piece'", with all of them joined by OR. Example:
                        // keyword "ab%" on filter columns code and name gives "code LIKE 'ab%' OR
                        // name LIKE 'ab%'".
                        if (strKeyValue != string.Empty)
                        {
                            if (bitFilter)
                            {
                                strSplitStr = (strKeyValue).Split(',');
                                for (int i = 0; i < strSplitStr.Length; i++)
                                {
                                    hasParam = false;
                                    if (Tools.GetStringColumnValue(strSplitStr[i]) != "")
                                    {
                                        for (int j = 0; j < strIgnore.Length; j++)
                                        {
                                            isSysPara = false;
                                            if (Tools.GetStringColumnValue(reader1["fchrFieldName"]).IndexOf(strIgnore[j], StringComparison.CurrentCultureIgnoreCase) != -1)
                                            {
                                                hasParam = true;
                                                if (Tools.GetBoolSysPara(strIgnore[j]))
                                                {
                                                    isSysPara = true;
                                                    break;
                                                }
                                            }
                                        }

                                        if (!hasParam || isSysPara)
                                        {
                                            strQLIKE += string.Format("{0} {1} LIKE '{2}'", strQLIKE == string.Empty ? "" : " OR ", reader1["fchrFieldName"], strSplitStr[i]);
                                        }
                                    }
                                }
                            }
                        }

                        // A Where node matching this column's description adds a condition, joined
                        // by AND after the first. With Value1 set it builds field BETWEEN
                        // L+Value+R AND L+Value1+R. A comma list in Value gives an OR group, e.g.
                        // "1,2" with "=" and quote marks gives " ( code = '1' OR code = '2' ) ".
                        // Otherwise it gives "field operator L+Value+R".
                        if (table.ContainsKey(reader1["fchrDescription"].ToString().ToLower()))
                        {
                            string[] SV = (string[])table[reader1["fchrDescription"].ToString().ToLower()];
                            if (SV.Length > 1 && SV[1] != string.Empty)
                            {
                                strQAND += string.Format(" {0} {1} BETWEEN {2}{3}{4} AND {2}{5}{4}", strQIN, reader1["fchrFieldName"], reader1["fchrLMark"], SV[0], reader1["fchrRMark"], SV[1]);
                            }
                            else
                            {
                                strSplitStr = (SV[0]).Split(',');

                                if (strSplitStr.Length > 1)
                                {
                                    strQAND += strQIN + " ( ";
                                    for (int i = 0; i < strSplitStr.Length; i++)
                                    {
                                        strQAND += string.Format(" {0} {1} {2}{3}{4}", reader1["fchrFieldName"], reader1["fchrOperator"], reader1["fchrLMark"], strSplitStr[i], reader1["fchrRMark"]);
                                        if (i != strSplitStr.Length - 1)
                                        {
                                            strQAND += " OR ";
                                        }
                                    }
                                    strQAND += " ) ";
                                }
                                else
                                {
                                    strQAND += string.Format(" {0} {1} {2} {3}{4}{5}", strQIN, reader1["fchrFieldName"], reader1["fchrOperator"], reader1["fchrLMark"], SV[0], reader1["fchrRMark"]);
                                }
                            }

                            if (strQIN == string.Empty)
                            {
                                strQIN = " AND ";
                            }
                        }
                    }
                    while (reader1.Read());

                    if ((reader1 != null) && (!reader1.IsClosed))
                    {
                        reader1.Close();
                    }

                    if (cn != null && cn.State != ConnectionState.Closed)
                    {
                        SqlAccess.Close(cn);
                    }

                    // Each InincludedSQL element supplies a raw SQL fragment that is ANDed into
                    // the where clause as given.
                    XmlNodeList nodes = root.SelectNodes("Where/InincludedSQL");
                    if (nodes.Count > 0)
                    {
                        foreach (XmlNode node in nodes)
                        {
                            var menu = (XmlElement)node;
                            strItemName = Tools.GetStringAttribute(menu, "Value");
                            if (strWhere != string.Empty)
                            {
                                strWhere = string.Format("{0} AND {1}", strWhere, strItemName);
                            }
                            else
                            {
                                strWhere = strItemName;
                            }
                        }
                    }

                    // Final order: (configured or custom where plus included fragments) AND
                    // (keyword ORs) AND (field conditions) AND (parent condition). The parentheses
                    // keep the OR list together. Example: "x=0", "a LIKE 'k' OR b LIKE 'k'" and
                    // "1=1" give "((x=0) AND (a LIKE 'k' OR b LIKE 'k')) AND (1=1)".
                    if (strQLIKE != string.Empty)
                    {
                        strWhere = strWhere == string.Empty ? strQLIKE : string.Format("({0}) AND ({1})", strWhere, strQLIKE);
                    }
                    if (strQAND != string.Empty)
                    {
                        strWhere = strWhere == string.Empty ? strQAND : string.Format("({0}) AND ({1})", strWhere, strQAND);
                    }

                    strWhere = strWhere == string.Empty ? strParentCondition : string.Format("({0}) AND ({1})", strWhere, strParentCondition);
                    // The uppercase SELECT, FROM, GROUP BY and ORDER BY written here are what
                    // SetPage searches for when it builds its count query.
                    sql = string.Format("SELECT {0} FROM {1} WHERE {2} {3} {4}", strQ, strTableName, strWhere, strGroupBy, strOrderBy);

                    // Fills ApplicationConstraints.DetailTableName and sets the three paging
                    // properties on rst.
                    SetPage(rst, sql, ApplicationConstraints.DetailTableName, iPageIndex, iPageSize, bPaging);

                    // The child fill runs only when both the child table name and the child query
                    // are configured.
                    if (!string.IsNullOrEmpty(strMasterSql) && !string.IsNullOrEmpty(strDetailSql))
                    {
                        if (!string.IsNullOrEmpty(strPrimaryKey))
                        {
                            // For each comma-separated key column i, the quoted values from all
                            // detail rows replace "@primarykey" followed by i+1 in the child SQL.
                            // Example: key fchrID with rows A and B turns @primarykey1 into
                            // 'A','B'. With no rows or no such column, a fixed GUID literal is put
                            // in so the IN list still parses.
                            string[] strPKArr = strPrimaryKey.Split(',');
                            string strPKTemp = string.Empty;
                            for (int i = 0; i < strPKArr.Length; i++)
                            {
                                strPKTemp = string.Empty;
                                for (int j = 0; j < rst.Tables[ApplicationConstraints.DetailTableName].Rows.Count; j++)
                                {
                                    if (rst.Tables[ApplicationConstraints.DetailTableName].Columns.Contains(strPKArr[i]))
                                    {
                                        if (string.IsNullOrEmpty(strPKTemp))
                                        {
                                            strPKTemp = "'" + Tools.GetStringColumnValue(rst.Tables[ApplicationConstraints.DetailTableName].Rows[j][strPKArr[i]]) + "'";
                                        }
                                        else
                                        {
                                            strPKTemp = strPKTemp + ",'" + Tools.GetStringColumnValue(rst.Tables[ApplicationConstraints.DetailTableName].Rows[j][strPKArr[i]]) + "'";
                                        }
                                    }
                                }
                                if (!string.IsNullOrEmpty(strPKTemp))
                                {
                                    strDetailSql = strDetailSql.Replace("@primarykey" + (i + 1), strPKTemp);
                                }
                                else
                                {
                                    strDetailSql = strDetailSql.Replace("@primarykey" + (i + 1), "'FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF'");
                                }
                            }
                        }

                        // An earlier child table of the same name is removed, after clearing
                        // relations and constraints so the removal does not throw.
                        if (rst.Tables.Contains(strMasterSql))
                        {
                            rst.Relations.Clear();
                            foreach (DataTable dt in rst.Tables)
                            {
                                dt.Constraints.Clear();
                            }
                            rst.Tables.Remove(strMasterSql);
                        }
                        SqlAccess.FillDataset(strCnn, CommandType.Text, strDetailSql, rst, strMasterSql);
                    }
                }
            }
        }

        /// <summary>
        /// 取数据对象
        /// </summary>
        /// <param name="strInput">XML格式输入字符串</param>
        /// <param name="strDatas">数据集字符串</param>
        /// <param name="strError">错误信息</param>
        public void GetReferData(string strInput, out string strDatas, out string strError)
        {
            // The DataSet is named "Data", so the serialised XML has a <Data> root element.
            DataSet rst = new DataSet("Data");
            XmlDocument doc = new XmlDocument();
            GetReferData(strInput, rst, out strError);
            // Tables exist only when the ReferSet and ReferSets rows were both found. Otherwise
            // doc is never loaded and strDatas comes back as an empty string.
            if (rst.Tables.Count > 0)
            {
                doc.LoadXml(rst.GetXml());
                XmlAttribute attrTotalPage = doc.CreateAttribute("TotalPage");
                attrTotalPage.Value = rst.ExtendedProperties["TotalPage"].ToString();
                XmlAttribute attrPageNum = doc.CreateAttribute("PageNum");
                attrPageNum.Value = rst.ExtendedProperties["PageNum"].ToString();
                XmlAttribute attrTotalRecord = doc.CreateAttribute("TotalRecord");
                attrTotalRecord.Value = rst.ExtendedProperties["TotalRecord"].ToString();

                XmlAttributeCollection attrs = doc.DocumentElement.Attributes;
                attrs.Append(attrTotalPage);
                attrs.Append(attrPageNum);
                attrs.Append(attrTotalRecord);
            }
            strDatas = doc.InnerXml.ToString();
        }

        /// <summary>
        /// 取凭单数据对象
        /// </summary>
        /// <param name="strInput">XML格式输入字符串</param>
        /// <param name="rst">数据集</param>
        /// <param name="strError">错误信息</param>
        public void GetOneVoucherData(string strInput, DataSet rst, out string strError)
        {
            strError = "";

            XmlDocument xmldoc = new XmlDocument();
            xmldoc.LoadXml(strInput);
            XmlNode root = xmldoc.DocumentElement;
            // TemplateName and KeyValue are both required attributes. The trimmed key goes into IN
            // ('...') as one quoted value.
            string strnodename = root.Attributes.GetNamedItem("TemplateName").InnerXml;
            string strnodeKey = root.Attributes.GetNamedItem("KeyValue").InnerXml.ToString().Trim();

            string sql = "select * from voucherset where fchrvouchername='" + strnodename.Replace("'", "''") + "'";
            // The code indexes Tables[0] and Tables[1] below, so rst is expected to arrive empty.
            // If no voucherset row matches, rst keeps only this configuration table.
            SqlAccess.FillDataset(strCnn, CommandType.Text, sql, rst, "voucherset");

            if (rst.Tables[0].Rows.Count > 0)
            {
                string strMainTable = rst.Tables[0].Rows[0]["fchrMainTableName"].ToString();
                string strDetailTable = rst.Tables[0].Rows[0]["fchrDetailTableName"].ToString();
                string strMainView = rst.Tables[0].Rows[0]["fchrMainViewName"].ToString();
                string strDetailView = rst.Tables[0].Rows[0]["fchrDetailViewName"].ToString();
                string strMainPrimaryKey = rst.Tables[0].Rows[0]["fchrMainPrimaryKey"].ToString();
                string strDetailForeignKey = rst.Tables[0].Rows[0]["fchrDetailForeignKey"].ToString();
                string strMaintSerialNOTableName = rst.Tables[0].Rows[0]["fchrSerialNoTableName"].ToString();
                string strDetailSavingCardNoName = rst.Tables[0].Rows[0]["fchrSavingCardNoTableName"].ToString();
                string strDetailGiftTokenNoName = rst.Tables[0].Rows[0]["fchrGiftTokenNOTableName"].ToString();
                string strDetailPrimaryKey = rst.Tables[0].Rows[0]["fchrDetailPrimaryKey"].ToString();
                string strDetailOrderField = rst.Tables[0].Rows[0]["fchrDetailOrderFieldName"].ToString();

                sql = "select * from vouchersets where fchrvouchername='" + strnodename.Replace("'", "''") + "' and fbitMainVouch=1";
                SqlAccess.FillDataset(strCnn, CommandType.Text, sql, rst, "vouchersets");
                string strfieldnames = "";
                // The main field list joins, with commas, the fchrFieldName of every vouchersets
                // row flagged fbitMainVouch=1.
                foreach (DataRow dr in rst.Tables[1].Rows)
                {
                    strfieldnames = strfieldnames + (strfieldnames == "" ? "" : ",") + dr["fchrFieldName"];
                }

                sql = "select " + strfieldnames + " from " + strMainView + " where " + strMainPrimaryKey + " in ('" + strnodeKey + "')";


                // The configuration tables are dropped before the data fills so the main data
                // becomes Tables[0] and the detail data Tables[1]. Any serial, saving card and
                // gift token tables follow in that order; the string overload depends on this
                // order.
                rst.Tables.Remove("voucherset");
                rst.Tables.Remove("vouchersets");
                SqlAccess.FillDataset(strCnn, CommandType.Text, sql, rst, strMainTable);



                sql = "select * from vouchersets where fchrvouchername='" + strnodename.Replace("'", "''") + "' and fbitMainVouch=0";
                SqlAccess.FillDataset(strCnn, CommandType.Text, sql, rst, "vouchersets");
                strfieldnames = "";
                foreach (DataRow dr in rst.Tables[1].Rows)
                {
                    strfieldnames = strfieldnames + (strfieldnames == "" ? "" : ",") + dr["fchrFieldName"];
                }


                // The detail rows are selected by foreign key, with an ORDER BY added only when an
                // order field is configured.
                sql = "select " + strfieldnames + " from " + strDetailView + " where " + strDetailForeignKey + " in ('" + strnodeKey + "')" + (strDetailOrderField == "" ? "" : " order by " + strDetailOrderField);


                rst.Tables.Remove("vouchersets");
                SqlAccess.FillDataset(strCnn, CommandType.Text, sql, rst, strDetailTable);

                // Serial numbers load only when a serial table is configured and there are fewer
                // than 1000 detail rows. For RetailReportSerialNO they are also limited to the
                // listed detail primary keys. Every extra table gets an empty fchrErrorInfo
                // column.
                if (strMaintSerialNOTableName != "" & strMaintSerialNOTableName != null)
                {
                    if (rst.Tables[strDetailTable].Rows.Count < 1000)
                    {
                        string keyvaluse = "";
                        foreach (DataRow dr in rst.Tables[strDetailTable].Rows)
                        {
                            if (keyvaluse.Length == 0)
                            {
                                keyvaluse = keyvaluse + "'" + dr[strDetailPrimaryKey].ToString() + "'";
                            }
                            else
                                keyvaluse = keyvaluse + ",'" + dr[strDetailPrimaryKey].ToString() + "'";
                        }
                        if (strMaintSerialNOTableName.Equals("RetailReportSerialNO"))
                        {
                            sql = " select  * ,'' as fchrErrorInfo from  " + strMaintSerialNOTableName + " where fchrReceiptID in ('" + strnodeKey + "') AND fchrReceiptDetailID in (" + keyvaluse + ") order by fchrSN ";
                        }
                        else
                        {
                            sql = " select  * ,'' as fchrErrorInfo from  " + strMaintSerialNOTableName + " where fchrReceiptID in ('" + strnodeKey + "') order by fchrSN ";
                        }
                        SqlAccess.FillDataset(strCnn, CommandType.Text, sql, rst, ApplicationConstraints.SerialNoTableName);
                    }

                }
                if (!string.IsNullOrEmpty(strDetailSavingCardNoName))
                {
                    sql = " select  * ,'' as fchrErrorInfo from  " + strDetailSavingCardNoName + " where fchrReceiptID in ('" + strnodeKey + "') order by fchrSCNO ";
                    // When a serial table is also configured and the main table is not InOutVouch
                    // (case-insensitive), card numbers already listed as serial numbers are
                    // excluded.
                    if (!string.IsNullOrEmpty(strMaintSerialNOTableName))
                    {
                        if (string.Compare("InOutVouch", strMainTable, true) == 0)
                        {
                            sql = " select  * ,'' as fchrErrorInfo from  " + strDetailSavingCardNoName + " where fchrReceiptID in ('" + strnodeKey + "')  order by fchrSCNO ";
                        }
                        else
                        {
                            sql = " select  * ,'' as fchrErrorInfo from  " + strDetailSavingCardNoName + " where fchrReceiptID in ('" + strnodeKey + "') AND fchrSCNO NOT IN ( SELECT fchrSN FROM " + strMaintSerialNOTableName + ") order by fchrSCNO ";
                        }
                    }
                    SqlAccess.FillDataset(strCnn, CommandType.Text, sql, rst, ApplicationConstraints.SavingCardNOTableName);

                }

                if (!string.IsNullOrEmpty(strDetailGiftTokenNoName))
                {
                    sql = " select  * ,'' as fchrErrorInfo from  " + strDetailGiftTokenNoName + " where fchrReceiptID in ('" + strnodeKey + "') order by fchrGTNO ";
                    SqlAccess.FillDataset(strCnn, CommandType.Text, sql, rst, ApplicationConstraints.UnSerialGiftToKenNoTableName);

                }

                // ExtendedProperties.Add throws if these keys already exist, so this method must
                // not be called twice on the same DataSet.
                rst.ExtendedProperties.Add("MainTableName", strMainTable);
                rst.ExtendedProperties.Add("DetailTableName", strDetailTable);
                rst.ExtendedProperties.Add("MainPrimaryKeyName", strMainPrimaryKey);
                rst.ExtendedProperties.Add("DetailPrimaryKeyName", strDetailPrimaryKey);


            }
        }

        /// <summary>
        /// 取出凭单数据
        /// </summary>
        /// <param name="strInput">XML格式输入字符串</param>
        /// <param name="strDatas">数据集</param>
        /// <param name="strError">错误信息</param>
        public void GetOneVoucherData(string strInput, out string strDatas, out string strError)
        {
            DataSet rst = new DataSet("Data");
            XmlDocument doc = new XmlDocument();
            GetOneVoucherData(strInput, rst, out strError);
            if (rst.Tables.Count > 0)
            {
                // Tables 0 and 1 are renamed Head and Body so the XML element names are fixed; the
                // original names are kept as root attributes.
                string strmasterVoucherTableName = rst.Tables[0].TableName;
                string strdetailVoucherTableName = rst.Tables[1].TableName;
                rst.Tables[0].TableName = "Head";
                rst.Tables[1].TableName = "Body";
                string strSerialNOTableName = "";
                // Whatever table is third is renamed SerialNO: the serial table, or else the
                // saving card or gift token table when no serial table was loaded.
                if (rst.Tables.Count > 2)
                {
                    strSerialNOTableName = rst.Tables[2].TableName;
                    rst.Tables[2].TableName = "SerialNO";
                }
                // The renamed tables are serialised here, so the renames above must come first.
                doc.LoadXml(rst.GetXml());

                XmlAttribute attrMasterTableName = doc.CreateAttribute("MainTable");
                attrMasterTableName.Value = strmasterVoucherTableName;
                XmlAttribute attrDetailTableName = doc.CreateAttribute("DetailTable");
                attrDetailTableName.Value = strdetailVoucherTableName;
                XmlAttributeCollection attrs = doc.DocumentElement.Attributes;
                attrs.Append(attrMasterTableName);
                attrs.Append(attrDetailTableName);
                if (strSerialNOTableName != "")
                {
                    XmlAttribute attrSerialNOTableName = doc.CreateAttribute("SerialNOTableName");
                    attrSerialNOTableName.Value = strSerialNOTableName;
                    attrs.Append(attrSerialNOTableName);
                }
            }
            strDatas = doc.InnerXml.ToString();
        }

        /// <summary>
        /// 获得凭单模版
        /// </summary>
        /// <param name="strInputXml">XML格式输入字符串</param>
        /// <param name="strTemplateXml">模版XML字符串</param>
        /// <param name="strError">错误信息</param>
        public void GetVoucherTemplateXml(string strInputXml, out string strTemplateXml, out string strError)
        {
            strError = "";

            XmlDocument xmldoc = new XmlDocument();
            xmldoc.LoadXml(strInputXml);
            XmlNode root = xmldoc.DocumentElement;
            string strnodename = root.Attributes.GetNamedItem("TemplateName").InnerXml;
            // The join gives one row per template field, with the voucherset header columns
            // repeated on each row.
            string sql = "select * from voucherset inner join vouchersets on voucherset.fchrvouchername=vouchersets.fchrvouchername where voucherset.fchrvouchername='" + strnodename.Replace("'", "''") + "'";
            DataSet rst = new DataSet("Data");
            SqlAccess.FillDataset(strCnn, CommandType.Text, sql, rst, "vouchertemplate");

            XmlDocument doc1 = new XmlDocument();
            // The DataSet XML is loaded into an XmlDocument and returned as its InnerXml, with
            // <Data> as the root.
            doc1.LoadXml(rst.GetXml());
            strTemplateXml = doc1.InnerXml.ToString();
        }

        /// <summary>
        /// A missing attribute yields an empty string instead of null, so callers can compare with
        /// "" directly.
        /// </summary>
        private string GetStringAttribute(XmlElement Node, string AttrName)
        {
            if (Node.HasAttribute(AttrName))
            {
                return Node.GetAttribute(AttrName);
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Casts to XmlElement, so passing any other node type throws InvalidCastException.
        /// </summary>
        private string GetStringAttribute(XmlNode Node, string AttrName)
        {
            return GetStringAttribute((XmlElement)Node, AttrName);
        }
    }
}
