/*
 * A report table whose rows come from SQL text stored in QueryText. GetSourceTable hands off to
 * GetDatabaseTable, which has two paths. It may return a DataTable passed in as a template
 * parameter. Otherwise it substitutes @name placeholders, checks TableCache for the final text,
 * runs the query through SqlHelper and caches the result. For the LSDPrintLabel and
 * LSDPrintKitchen templates it rebuilds RetailVouchDetail as string rows, one per unit of
 * quantity, each with an ingredient summary.
 */
using System;
using System.Collections.Generic;
using UFIDA.Retail.PosPrint.Interfaces;
using System.ComponentModel;
using System.Data;
using UFIDA.Retail.PosPrint.Utility;
using System.Xml;
using System.Windows.Forms;
using System.Collections.Specialized;
using System.ComponentModel.Design;
using System.Drawing.Design;
using UFIDA.Retail.PosPrint.Common;
using System.Security.Cryptography.X509Certificates;
using System.ComponentModel.Design.Serialization;

namespace  UFIDA.Retail.PosPrint.DataSource
{
    /// <summary>
    /// 报表的数据表
    /// </summary>
    public class ReportDataTable : ReportDataSourceTable
    {
        private string queryText;
        /// <summary>
        /// 数据表的查询语句
        /// </summary>
        [UDescription("RES_STR_INFO_0014", "数据表的查询语句", typeof(UFIDA_Retail_PosPrint_DataSource)),
        ReadOnly(false),
        UCategory("RES_STR_INFO_0016", "数据", typeof(UFIDA_Retail_PosPrint_DataSource)),
        Editor("System.ComponentModel.Design.MultilineStringEditor, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", typeof(UITypeEditor)),
        Browsable(true),
        UDisplayName("RES_STR_INFO_0015", "查询语句", typeof(UFIDA_Retail_PosPrint_DataSource))]
        public string QueryText
        {
            get { return queryText; }
            set { queryText = value; }
        }
        /// <summary>
        /// 根据参数集合获取CommandText
        /// </summary>
        /// <param name="parameters"></param>
        /// <returns></returns>
        public string GetCommandText(NameValueCollection parameters)
        {
            if (parameters == null)
            {
                return QueryText;
            }
            string commandText = QueryText;
            foreach (string key in parameters.Keys)
            {
                string value = parameters[key];
                // Keys are replaced as plain text in collection order. With keys "id" (value 5)
                // and "id2", if "id" comes first, "@id2" becomes "52" before "id2" is reached.
                commandText = commandText.Replace("@" + key, value);
            }
            return commandText;
        }

        public override void FromXmlNode(System.Xml.XmlNode xnDataSourceTable)
        {
            Name = XmlHelper.GetAttributeValue(xnDataSourceTable, "Name");
            Text = XmlHelper.GetAttributeValue(xnDataSourceTable, "Text");
            QueryText = XmlHelper.GetAttributeValue(xnDataSourceTable, "QueryText");
            // TableType gets this fixed label rather than a value read from XML. The collection
            // editor gives new data tables the same label.
            TableType = "数据表";

            foreach (XmlNode xnDataSourceColumn in xnDataSourceTable.ChildNodes)
            {
                ReportDataSourceColumn column = new ReportDataSourceColumn();
                column.FromXmlNode(xnDataSourceColumn);
                Columns.Add(column);
            }


        }



        public override DataTable GetSourceTable(IValueParseContext context)
        {

            return GetDatabaseTable(context);
        }


        /// <summary>
        /// 连接数据库获取结果集
        /// </summary>
        /// <param name="context">报表数据集解析后的对象</param>
        /// <returns>返回结果集</returns>
        public virtual DataTable GetDatabaseTable(IValueParseContext context)
        {
            string queryText = QueryText;



            //如果是参数模板的表 则从模板参数里找
            if (QueryText.StartsWith("#"))
            {
                foreach (IReportParameter parameter in context.TemplateDocument.Parameters)
                {
                    if (QueryText.Remove(0, 1) == parameter.Name)
                    {
                        if (parameter.Value is DataTable)
                        {
                            return parameter.Value as DataTable;
                        }
                    }
                }
            }

            //上下文替换
            if (QueryText.Contains("@"))
            {
                // Placeholders are replaced from the template parameters. The local queryText is
                // both the SQL that runs and the cache key below.
                queryText = ReplaceQueryText(QueryText, context.TemplateDocument.Parameters);
            }
            // The cache key is the text after substitution, so a later call whose parameters
            // produce the same SQL is answered from TableCache without querying the database.
            if (TableCache.Contains(queryText))
            {
                return TableCache.GetTable(queryText);
            }

            try
            {
                UFIDA.Retail.Utility.Logger.WriteLine("执行查询：\r\n" + queryText);

                DataTable table = SqlHelper.ExecuteDataTable(context.ConnectionString, queryText);
                table.TableName = Name;

                //拆分数量、增加配料
                if (((context.TemplateDocument as UFIDA.Retail.PosPrint.Common.TemplateDocument).Name == "LSDPrintLabel" || (context.TemplateDocument as UFIDA.Retail.PosPrint.Common.TemplateDocument).Name == "LSDPrintKitchen") && table.TableName == "RetailVouchDetail")
                {
                    // The result is rebuilt only when the template is LSDPrintLabel or
                    // LSDPrintKitchen and this table's Name, just copied to the result, is
                    // RetailVouchDetail.
                    UFIDA.Retail.Utility.Logger.WriteLine("拆分数量、增加配料");
                    // Keeps the original column names but types every column as string, because
                    // each value below is written through ToString.
                    DataTable tableN = new DataTable(Name);
                    foreach (DataColumn item in table.Columns)
                    {
                        tableN.Columns.Add(item.ColumnName, System.Type.GetType("System.String"));
                    }
                    foreach (DataRow dr in table.Rows)
                    {
                        // Doubles single quotes so the ID fits inside the quoted literal of both
                        // lookups below.
                        string detailId = dr["fchrRetailVouchDetailID"].ToString().Replace("'", "''");
                        string s1 = "select 1 from RetailVouchIngredient where fchrRetailVouchDetailID = '" + detailId + "'";
                        System.Data.DataTable tableSearchIng = SqlHelper.ExecuteDataTable(context.ConnectionString, s1);
                        // A detail whose own ID appears in fchrRetailVouchDetailID of the
                        // ingredient table is left out of the rebuilt table entirely. Only details
                        // with no such row are expanded.
                        if (tableSearchIng.Rows.Count <= 0)
                        {
                            //配料
                            string s2 = "select fchrIngredientName,flotPrice,flotQuantity from RetailVouchIngredient where fchrRVDetailParentID = '" + detailId + "' order by flotPrice";
                            System.Data.DataTable tableSearchIngro = SqlHelper.ExecuteDataTable(context.ConnectionString, s2);
                            string fchrIngredient = "";
                            Boolean _isFirstSalePrice = true;
                            foreach (System.Data.DataRow item in tableSearchIngro.Rows)
                            {
                                // Free ingredients are shown as [name]. The first priced one
                                // starts a new line, and priced ones show name and quantity.
                                // Example: a free A, then a priced B with quantity 1, gives
                                // "[A]\r\n[B 数量1]".
                                if (Convert.ToSingle(item["flotPrice"].ToString()) == 0)
                                {
                                    fchrIngredient += "[" + item["fchrIngredientName"].ToString() + "]";
                                }
                                else
                                {
                                    if (_isFirstSalePrice && fchrIngredient.Length > 0)
                                    {
                                        fchrIngredient = fchrIngredient + "\r\n";
                                        _isFirstSalePrice = false;
                                    }
                                    fchrIngredient = fchrIngredient + "[" + item["fchrIngredientName"].ToString() + " 数量" + item["flotQuantity"].ToString() + "]";
                                }
                            }

                            // Adds one row per unit while i is below the quantity. A quantity of 3
                            // gives three rows, 2.5 also gives three, and 0 gives none.
                            for (int i = 0; i < Convert.ToSingle(dr["flotQuantity"].ToString()); i++)
                            {
                                DataRow rowN = tableN.NewRow();
                                foreach (DataColumn item in table.Columns)
                                {
                                    if (item.ColumnName == "flotQuantity" || item.ColumnName == "flotDiscountRate")
                                    {
                                        // Divides by the original quantity, so a detail with
                                        // quantity 3 and discount rate 6 yields three rows, each
                                        // with quantity 1 and rate 2.
                                        rowN[item.ColumnName] = Convert.ToString(Convert.ToSingle(dr[item].ToString()) / Convert.ToSingle(dr["flotQuantity"].ToString()));
                                    }
                                    else if (item.ColumnName == "fchrIngredient")
                                    {
                                        rowN[item.ColumnName] = fchrIngredient;
                                    }
                                    else
                                    {
                                        rowN[item.ColumnName] = dr[item].ToString();
                                    }
                                }
                                tableN.Rows.Add(rowN);
                            }
                        }
                    }
                    // The expanded table, not the raw result, is cached under the query text, so
                    // later calls with the same text also receive expanded rows.
                    TableCache.Add(queryText, tableN);
                    return tableN;
                }

                TableCache.Add(queryText, table);
                return table;
            }
            catch (Exception exp)
            {
                // Any failure while logging, querying, rebuilding or caching becomes a new
                // Exception. Its message is the resource text formatted with the original message,
                // and the original exception is not attached.
                throw new Exception(string.Format(UFIDA_Retail_PosPrint_DataSource.RES_STR_INFO_0004, exp.Message));
            }

        }

        /// <summary>
        /// 上下文替换
        /// </summary>
        /// <param name="queryText"></param>
        /// <param name="parms"></param>
        /// <returns></returns>
        public string ReplaceQueryText(string queryText, System.Collections.Generic.List<IReportParameter> parms)
        {
            // Replaces placeholders as plain text in list order, using each value's ToString.
            // Parameters with a null Value are skipped, so their placeholders stay in the text.
            foreach (var item in parms)
            {
                if (item.Value != null)
                {
                    queryText = queryText.Replace("@" + item.Name, item.Value.ToString());
                }
            }
            return queryText;
        }
    }
}
