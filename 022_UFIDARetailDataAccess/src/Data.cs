/*
 * Serves one page of lookup data. GetPageDataSet reads a request XML and loads the matching
 * template XML from a fixed folder. It builds a SQL select from the template's Query element and
 * an optional search keyword. SetPage counts the matching rows, clamps the requested page and
 * fills the detail table with that page, recording totals in ExtendedProperties. SetDTDataGrid
 * turns the template's Grid and AssignValue elements into two more tables, so the caller gets
 * display and assignment settings next to the rows.
 */
using System;
using System.Data;
using System.IO;
using System.Xml;


using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.DataAccess
{
    public partial class Data
    {
        private IDbTransaction transaction;
        /// <summary>
        /// Connection string passed to both SqlAccess.FillDataset calls in SetPage.
        /// </summary>
        private string con = "";
        private DataSet ds = new DataSet();
        public Data()
        {
        }


        /// <summary>
        /// 获取一个页面的数据
        /// </summary>
        /// <param name="UserInfo">客户端传来的值,格式为：【uid="操作员";ts="2008-01-28 12:33:49.999"】</param>
        /// <param name="InXML">客户端传来的值,格式为：【<Root TemplateID="Aty_Check" PageNumber="2" KeyValue="A03" PageSize="10"/>】</param>
        /// <param name="OutXML">服务端返回的参照数据集</param>
        /// <param name="ErrDesc">服务端返回的错误</param>
        public void GetPageDataSet(string UserInfo, string InXML, ref DataSet OutXML, ref object ErrDesc)
        {
            //声明变量
            string TempLateID;
            int PageSize;
            string PageNumber, KeyValue, sql;
            string where = " where ";
            // Any DataSet the caller passed in is replaced, so the result holds only the tables
            // added below.
            OutXML = new DataSet();
            string Caption, OrderBy, DefaultWhere;
            int SplitPage;
            //----------------------
            string XMLPath = "E:\\U8LSData";
            XmlDocument inXml = new XmlDocument();

            inXml.LoadXml(InXML);

            //初始化传入的参数，模板ID，页号，关键字，页大小
            TempLateID = inXml.DocumentElement.GetAttribute("TemplateID");
            PageNumber = inXml.DocumentElement.GetAttribute("PageNumber");
            KeyValue = inXml.DocumentElement.GetAttribute("KeyValue");
            // int.Parse throws when PageSize is missing or not numeric; PageNumber is parsed the
            // same way when SetPage is called.
            PageSize = int.Parse(inXml.DocumentElement.GetAttribute("PageSize"));
            //载入模板xml，模板必须位于参照模板目录之内
            string referFolder = Path.GetFullPath(XMLPath + "\\xml\\Refer\\");
            string templatePath = Path.GetFullPath(XMLPath + "\\xml\\Refer\\" + TempLateID + ".xml");
            // GetFullPath resolves ".." segments, so a TemplateID whose resolved path leaves the
            // Refer folder fails this prefix check and throws before any file is read.
            if (!templatePath.StartsWith(referFolder, StringComparison.OrdinalIgnoreCase))
            {
                throw new ArgumentException("Invalid TemplateID: " + TempLateID);
            }
            inXml = Tools.LoadXml(XMLPath + "\\xml\\Refer\\" + TempLateID + ".xml", true);
            Caption = inXml.DocumentElement.GetAttribute("Caption");
            SplitPage = int.Parse(inXml.DocumentElement.GetAttribute("SplitPage"));
            // A PageSize of 0 falls back to the template's SplitPage value.
            if (PageSize == 0)
            {
                PageSize = SplitPage;
            }
            // SelectSingleNode returns null when the template has no Query element, and the
            // GetAttribute calls below would then throw.
            XmlElement query = (XmlElement)inXml.DocumentElement.SelectSingleNode("Query");
            sql = query.GetAttribute("Select");
            OrderBy = query.GetAttribute("OrderBy");
            DefaultWhere = query.GetAttribute("DefaultWhere");
            KeyValue = KeyValue.Trim();
            string PrimaryKeyField = query.GetAttribute("PrimaryKeyField");

            //当用户有输入一些参照条件的时候
            if (KeyValue != "")
            {
                // Doubling single quotes keeps the keyword inside the SQL string literals built
                // below.
                string safeKeyValue = KeyValue.Replace("'", "''");
                // With DefaultWhere "x=1" and one like-condition on A, the clause becomes " where
                // ((x=1) and (A like '%k%' )) ", so the default filter is always ANDed with the
                // keyword conditions.
                if (DefaultWhere != "")
                {
                    //此方法比较特别，default where 出现时如果不注意容易出现错误
                    //你可以这么理解，任何时候都需要[xx=xx and]这种形式
                    where += "((" + DefaultWhere + ") and (";
                }
                //初始化参照的条件
                foreach (XmlElement element in query.ChildNodes)
                {
                    string field = element.GetAttribute("Field");
                    string oper = element.GetAttribute("Oper");
                    // The flag is inverted. A template Sign of "1" gives an exact comparison with
                    // no wildcards, and any other value wraps the keyword in LWildCard and
                    // RWildCard.
                    string sign = element.GetAttribute("Sign") == "1" ? "0" : "1";
                    string lwildcard = element.GetAttribute("LWildCard");
                    string rwildcard = element.GetAttribute("RWildCard");
                    if (sign == "1")
                    {
                        where += field + " " + oper + " " + "'" + lwildcard + safeKeyValue + rwildcard + "' or ";
                    }
                    else
                    {
                        where += field + " " + oper + " '" + safeKeyValue + "' or ";
                    }
                }
                // Each condition ends in " or ". Cutting at the last "or" drops the trailing one,
                // leaving for example " where A like '%k%' or B = 'k' ".
                if (where.LastIndexOf("or") >= 0)
                {
                    where = where.Substring(0, where.LastIndexOf("or"));
                }
                //结束参照条件的添加
                if (DefaultWhere != "")
                {
                    where += ")) ";
                }
                //添加后追加到SQL语句上面。
                sql = sql + where + OrderBy;
            }
            else
            {
                // With no keyword, only the template's DefaultWhere, if any, filters the rows.
                if (DefaultWhere != "")
                {
                    sql = sql + " where " + DefaultWhere + " " + OrderBy;
                }
                else
                {
                    sql = sql + " " + OrderBy;
                }
            }
            //ds是最终落地数据集

            ds = this.SetPage(ref OutXML, sql, int.Parse(PageNumber), PageSize, ref ErrDesc);

            // The Grid and AssignValue children become tables named DTDataGrid and AssignValue in
            // the output.
            query = (XmlElement)inXml.DocumentElement.SelectSingleNode("Grid");
            OutXML.Tables.Add(SetDTDataGrid(query, "DTDataGrid"));

            query = (XmlElement)inXml.DocumentElement.SelectSingleNode("AssignValue");
            OutXML.Tables.Add(SetDTDataGrid(query, "AssignValue"));
            //添加标题
            if (Caption == "")
            {
                Caption = "参照选择";
            }

            // Title is added after SetPage because SetPage clears ExtendedProperties before adding
            // the paging values.
            OutXML.ExtendedProperties.Add("Title", Caption);
        }

        /// <summary>
        /// 设置DataTable的值
        /// </summary>
        /// <param name="Node">XML节点</param>
        /// <param name="srcTable">源数据库的表</param>
        /// <returns> </returns>
        private DataTable SetDTDataGrid(XmlElement Node, string srcTable)
        {
            DataTable oTable = new DataTable(srcTable);

            // Columns come from the attributes of the first child only. A later child lacking one
            // of them gets an empty string from GetAttribute, and its extra attributes are
            // ignored.
            XmlElement element = (XmlElement)Node.FirstChild;
            foreach (XmlAttribute Attribute in element.Attributes)
            {
                oTable.Columns.Add(Attribute.LocalName);
            }


            XmlElement TempNode;
            DataRow oRow;
            foreach (XmlElement nd in Node.ChildNodes)
            {
                TempNode = nd;
                oRow = oTable.NewRow();
                foreach (DataColumn dataColumn in oTable.Columns)
                {

                    oRow[dataColumn] = TempNode.GetAttribute(dataColumn.ColumnName).ToString();
                }
                oTable.Rows.Add(oRow);
            }

            return oTable;
        }


        /// <summary>
        /// 设置数据集数据相关的属性
        /// </summary>
        /// <param name="OutXML"></param>
        /// <param name="sql"></param>
        /// <param name="pgnum"></param>
        /// <param name="pagesize"></param>
        /// <param name="ErrDesc"></param>
        /// <returns></returns>
        private DataSet SetPage(ref DataSet OutXML, string sql, int pgnum, int pagesize, ref object ErrDesc)
        {
            string sql2 = sql;
            
            // The count query keeps everything from the case-sensitive "From" onward. For example,
            // "select a,b From T where x Order by a" becomes "select count(*) From T where x "
            // once the Order clause is cut below.
            sql2 = "select count(*) " + sql.Substring(sql.IndexOf("From"));
            if (sql2.IndexOf("Order") > 0)
            {
                sql2 = sql2.Substring(0, sql2.IndexOf("Order"));
            }
            int total = 0;
            //获取总共行数，并且设置
            SqlAccess.FillDataset(con, CommandType.Text, sql2, OutXML, ApplicationConstraints.DetailTableName);

            // The count lands in the detail table, and its single cell is the total row count.
            total = Convert.ToInt32(OutXML.Tables[ApplicationConstraints.DetailTableName].Rows[0][0]);
            //取开始位置
            int starti = pagesize * (pgnum - 1);
            //取当前页码
            int realpn = pgnum;
            //总共页面数
            int pgcnt;
            // Page count is the ceiling of total over pagesize: 25 rows at 10 per page gives 3
            // pages. A pagesize of 0 throws on the modulo.
            if (total % pagesize != 0)
            {
                pgcnt = total / pagesize + 1;
            }
            else
            {
                pgcnt = total / pagesize;
            }

            //当前页面有效性校验
            if (starti > total)
            {
                // A start past the total moves to the last page. With 25 rows, size 10 and page 5,
                // starti is 40, so realpn becomes 3 and starti is recalculated as 20.
                realpn = pgcnt;
            }

            //校验后从新计算
            starti = (realpn - 1) * pagesize;

            // Clearing first means repeated calls never hit a duplicate-key error from Add.
            OutXML.ExtendedProperties.Clear();
            //将查询结果返回给客户端

            OutXML.ExtendedProperties.Add("TotalPage", pgcnt);
            OutXML.ExtendedProperties.Add("PageNum", realpn);
            OutXML.ExtendedProperties.Add("TotalRecord", total);

            if (OutXML.Tables[ApplicationConstraints.DetailTableName] != null)
            {
                // Removes the count row so the detail table holds only the page rows filled next.
                OutXML.Tables[ApplicationConstraints.DetailTableName].Clear();
            }

            //获取相关数据到DataSet
            //填充sql返回的结果到dataset，注意对应的数据库，oracle和sqlserver不一样
            SqlAccess.FillDataset(con, CommandType.Text, sql, OutXML, ApplicationConstraints.DetailTableName, starti, pagesize);
            return ds;
        }


        //'***功能:实现单据保存
        //'***输入: UserInfo 操作员及时间戳信息
        //'***返回: ErrDesc 错误描述
        //'***返回: InXML 单据ID
        //'***返回：OutXML 单据数据
        //'***名称：SaveReceipt
        public void Save(string UserInfo, DataSet InDataSet, ref string OutXML, ref string ErrDesc)
        {
            // Passes all arguments to SaveReceipt unchanged, so its results come back through the
            // same ref parameters.
            SaveReceipt(UserInfo,InDataSet, ref OutXML,ref ErrDesc);
        }

        /// <summary>
        /// Stores whatever transaction the caller assigns; the accessors only read and write the
        /// backing field.
        /// </summary>
        public IDbTransaction Transaction
        {
            get { return transaction; }
            set { transaction = value; }
        }
    }
}
