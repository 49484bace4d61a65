/*
 * Builds and prints sale receipts along two paths chosen by the PosPrintDesignVersion system
 * parameter. In version 1, GetPrintLSReceiptXML loads an XML template and may patch its SQL
 * through Modify rules. It then runs each table query into one DataSet and walks the Layout
 * section recursively through AddLayout, AddItem, AddList and AddCycle, producing a layout
 * document that PrintV1 or SaleBillPrintV1 sends to the print library. In version 2, PrintV2 fills
 * a Hashtable with the key, store details and number formats and passes it to
 * PosPrint.PrintReceipt. Version 1 errors travel in the shared ref ErrDesc string.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.Data.SqlClient;
using System.Data;
using UFIDA.Retail.Utility;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using System.Drawing.Printing;
using System.Collections;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// Holds no fields: every member is static, and data passes through parameters, system
    /// parameters or the database.
    /// </summary>
    public class PrintReceipt
    {
        /// <summary>
        /// Returns the receipt layout XML for one document, or an empty string with ErrDesc set.
        /// The caller must pass ErrDesc empty, because any text left in it at the end, from the
        /// caller or from a layout step, makes the method return an empty string.
        /// </summary>
        public static string GetPrintLSReceiptXML(string PrimaryKey, string TemplateID, ref string ErrDesc)
        {
            // An empty key is rejected before any file or database access; a null key passes here
            // and InitDataSet substitutes it as empty text.
            if (PrimaryKey == "")
            {
                ErrDesc = UFIDA_Retail_Components.RES_STR_INFO_0310;
                return "";
            }

            XmlDocument posDoc = new XmlDocument();
            try
            {
                // The template path is DataPath plus \xml\Template\<TemplateID>.xml. Only XML
                // parse errors become ErrDesc; other load failures, such as a missing file,
                // propagate to the caller.
                posDoc.Load(SysPara.GetSysPara("DataPath") + "\\xml\\Template\\" + TemplateID + ".xml");
            }
            catch (XmlException e)
            {
                ErrDesc = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0158,
                                    TemplateID,
                                    e.Message);
                return "";
            }

            XmlElement SqlSettingNode = (XmlElement)posDoc.DocumentElement.SelectSingleNode("SqlSetting");

            if (SqlSettingNode == null)
            {
                ErrDesc = UFIDA_Retail_Components.RES_STR_INFO_0311;
                return "";
            }

            // Modify rules run only when CanModify reads TRUE in any letter case; otherwise any
            // {@Modify} placeholder stays in the SQL as written.
            if (SqlSettingNode.HasAttribute("CanModify"))
            {
                if (SqlSettingNode.Attributes["CanModify"].Value.ToUpper() == "TRUE")
                {
                    ModifySqlSettingXml(ref SqlSettingNode);
                }
            }


            // The SysConn connection is opened just for the queries and closed right after, so the
            // layout walk works only on the in-memory DataSet.
            SqlConnection sConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
            SqlAccess.Open(sConn);
            DataSet ds = InitDataSet(sConn, SqlSettingNode, PrimaryKey);
            SqlAccess.Close(sConn);

            XmlDocument LayoutDoc = new XmlDocument();
            LayoutDoc.LoadXml("<layout/>");
            XmlElement Layout = LayoutDoc.DocumentElement;

            // The variable is reused for the Layout section that drives the output. The top level
            // passes no row, so a "子表" item outside a Cycle has no row to read and yields an empty
            // value.
            SqlSettingNode = (XmlElement)posDoc.DocumentElement.SelectSingleNode("Layout");
            AddLayout(Layout, SqlSettingNode, ds, null, ref ErrDesc);

            if (ErrDesc != "")
            {
                return "";
            }
            return Layout.OuterXml;
        }
        /// <summary>
        /// Works like the other overload, except that the caller's tables can replace queried
        /// tables before layout.
        /// </summary>
        public static string GetPrintLSReceiptXML(string PrimaryKey, string TemplateID, ref string ErrDesc, DataSet exteriorData)
        {
            if (PrimaryKey == "")
            {
                ErrDesc = UFIDA_Retail_Components.RES_STR_INFO_0310;
                return "";
            }
            XmlDocument posDoc = new XmlDocument();
            try
            {
                posDoc.Load(SysPara.GetSysPara("DataPath") + "\\xml\\Template\\" + TemplateID + ".xml");
            }
            catch (XmlException e)
            {
                ErrDesc = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0158,
                                    TemplateID,
                                    e.Message);
                return "";
            }

            XmlElement SqlSettingNode = (XmlElement)posDoc.DocumentElement.SelectSingleNode("SqlSetting");

            if (SqlSettingNode == null)
            {
                ErrDesc = UFIDA_Retail_Components.RES_STR_INFO_0311;
                return "";
            }

            if (SqlSettingNode.HasAttribute("CanModify"))
            {
                if (SqlSettingNode.Attributes["CanModify"].Value.ToUpper() == "TRUE")
                {
                    ModifySqlSettingXml(ref SqlSettingNode);
                }
            }

            SqlConnection sConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
            SqlAccess.Open(sConn);
            DataSet ds = InitDataSet(sConn, SqlSettingNode, PrimaryKey);
            SqlAccess.Close(sConn);
            // Each exterior table whose name matches a queried table replaces it, and unmatched
            // exterior tables are ignored, so no new tables are added. The copy is needed because
            // a DataTable can belong to only one DataSet; adding the caller's own table would
            // throw, and the copy leaves the caller's DataSet untouched.
            if (exteriorData != null)
            {
                DataTable table = new DataTable();
                string tableName = "";
                for (int i = 0; i < exteriorData.Tables.Count; i++)
                {
                    table = exteriorData.Tables[i];
                    tableName = table.TableName;
                    if (ds.Tables.Contains(tableName))
                    {
                        ds.Tables.Remove(tableName);
                        table = table.Copy();
                        table.TableName = tableName;
                        ds.Tables.Add(table);
                    }
                }
            }

            XmlDocument LayoutDoc = new XmlDocument();
            LayoutDoc.LoadXml("<layout/>");
            XmlElement Layout = LayoutDoc.DocumentElement;

            SqlSettingNode = (XmlElement)posDoc.DocumentElement.SelectSingleNode("Layout");
            AddLayout(Layout, SqlSettingNode, ds, null, ref ErrDesc);
            if (ErrDesc != "")
            {
                return "";
            }
            return Layout.OuterXml;
        }

        /// <summary>
        /// Applies each Modify child of SqlSetting. Its comma-separated Params and Type lists are
        /// matched by position: entries typed "参数" become the named system parameter in single
        /// quotes with inner quotes doubled, and other entries stay literal. The values then fill
        /// the {0}, {1} slots of Condition; for example, Condition ID={0} with a parameter value
        /// A'1 gives ID='A''1'. The edits change only the loaded document.
        /// </summary>
        private static void ModifySqlSettingXml(ref XmlElement element)
        {
            XmlNodeList nodes = element.SelectNodes("Modify");

            string TableName;
            string Condition;
            string[] Params;
            string[] Types;

            foreach (XmlNode node in nodes)
            {
                TableName = node.Attributes["Table"].Value;
                Condition = node.Attributes["Condition"].Value;
                Params = node.Attributes["Params"].Value.Split(',');
                Types = node.Attributes["Type"].Value.Split(',');

                for (int i = 0; i < Params.Length; i++)
                {
                    switch (Types[i])
                    {
                        case "参数":
                            Params[i] = string.Format("'{0}'", (Tools.GetStringSysPara(Params[i]) ?? "").Replace("'", "''"));
                            break;
                    }
                }

                Condition = string.Format(Condition, Params);

                ModifySql(ref element, TableName, Condition);
            }
        }

        private static void ModifySql(ref XmlElement element, string strTableName, string strCondition)
        {
            XmlNodeList tableList = element.SelectNodes("Table");

            foreach (XmlNode tb in tableList)
            {
                if (tb.Attributes["Name"].Value == strTableName)
                {
                    tb.Attributes["SQL"].Value = tb.Attributes["SQL"].Value.Replace("{@Modify}", strCondition);
                }
            }
        }

        private static DataSet InitDataSet(SqlConnection sConn, XmlElement SqlSettingNode, string PrimaryKey)
        {
            DataSet ds = new DataSet("Main");

            XmlNodeList NodeList = SqlSettingNode.SelectNodes("Table");

            string strTableName;
            string sql;

            foreach (XmlElement node in NodeList)
            {
                strTableName = Tools.GetStringAttribute(node, "Name");
                sql = Tools.GetStringAttribute(node, "SQL");
                sql = sql.Replace("{@PrimaryKey}", (PrimaryKey ?? "").Replace("'", "''"));
                SqlAccess.FillDataset(sConn, CommandType.Text, sql, ds, strTableName);
            }
            return ds;
        }

        /// <summary>
        /// Walks the direct children of a template node in order and appends output for Item, List
        /// and Cycle elements; other names are skipped. It does not stop on ErrDesc, so later
        /// siblings still render after an error. The row argument is the current Cycle row, or null
        /// outside a Cycle.
        /// </summary>
        private static void AddLayout(XmlElement TatgetRoot, XmlElement TemplateRoot, DataSet ds, DataRow row, ref string ErrDesc)
        {
            foreach (XmlElement TemplateNode in TemplateRoot.ChildNodes)
            {
                switch (TemplateNode.Name)
                {
                    case "Item":
                        AddItem(TatgetRoot, TemplateNode, ds, row, ref ErrDesc);
                        break;
                    case "List":
                        AddList(TatgetRoot, TemplateNode, ds, ref ErrDesc);
                        break;
                    case "Cycle":
                        AddCycle(TatgetRoot, TemplateNode, ds, ref ErrDesc);
                        break;
                }

            }
        }

        /// <summary>
        /// Emits a list element that carries the template's Cols and ColsWidth text unchanged and
        /// holds the List's rendered children.
        /// </summary>
        private static void AddList(XmlElement TargetRoot, XmlElement TemplateNode, DataSet ds, ref string ErrDesc)
        {
            string Cols = Tools.GetStringAttribute(TemplateNode, "Cols");

            string ColsWidth = Tools.GetStringAttribute(TemplateNode, "ColsWidth");

            XmlElement List = TargetRoot.OwnerDocument.CreateElement("list");

            List.SetAttribute("cols", Cols);
            List.SetAttribute("colswidth", ColsWidth);
            // The List's children always get a null row, even when the List sits inside a Cycle.
            AddLayout(List, TemplateNode, ds, null, ref ErrDesc);
            // If the nested render leaves ErrDesc exactly "空", the error is cleared and the whole
            // list is dropped. Any other value, empty or not, keeps the list and leaves ErrDesc
            // for the caller.
            if (ErrDesc == "空")
            {
                ErrDesc = "";
            }
            else
            {
                TargetRoot.AppendChild(List);
            }

        }

        /// <summary>
        /// Repeats the Cycle's children once per row of the table named by its Table attribute,
        /// appending straight into the target with no wrapper element. Each row is passed down so
        /// "子表" items read its columns; for example, a 3-row table gives three copies of the item
        /// set.
        /// </summary>
        private static void AddCycle(XmlElement TargetRoot, XmlElement TemplateRoot, DataSet ds, ref string ErrDesc)
        {

            string TableName = Tools.GetStringAttribute(TemplateRoot, "Table");

            // A missing or empty Table attribute sets ErrDesc and renders nothing.
            if (TableName == "")
            {
                ErrDesc = UFIDA_Retail_Components.RES_STR_INFO_0312;
                return;
            }


            DataTable dt = ds.Tables[TableName];
            // An empty table renders nothing and sets ErrDesc. At top level that makes
            // GetPrintLSReceiptXML return an empty string; inside a List, the "空" check in AddList
            // decides what happens.
            if (dt.Rows.Count > 0)
            {
                foreach (DataRow row in dt.Rows)
                {
                    AddLayout(TargetRoot, TemplateRoot, ds, row, ref ErrDesc);
                    // Stops after the first row that leaves ErrDesc non-empty, which includes
                    // ErrDesc already being set before the Cycle began.
                    if (ErrDesc != "")
                    {
                        return;
                    }
                }
            }
            else
            {
                ErrDesc = UFIDA_Retail_Components.RES_STR_INFO_0313;
            }
        }

        /// <summary>
        /// Resolves one Item's value from the source named in its "格式" attribute. "自由" uses Content
        /// as literal text, "参数" treats Content as a system parameter name, and "子表" reads column
        /// Content from the current Cycle row. Any other value is taken as a table name whose first
        /// row supplies column Content.
        /// </summary>
        private static void AddItem(XmlElement TargetRoot, XmlElement Node, DataSet ds, DataRow row, ref string ErrDesc)
        {
            string Tpye = Tools.GetStringAttribute(Node, "格式");
            string Title = Tools.GetStringAttribute(Node, "Title");
            string Content = Tools.GetStringAttribute(Node, "Content");
            string Style = Tools.GetStringAttribute(Node, "Style");
            string Align = Tools.GetStringAttribute(Node, "Align");
            string ColSpan = Tools.GetStringAttribute(Node, "ColSpan");
            // The Format text is applied twice: once by the column readers and again by the item
            // writer.
            string Format = Tools.GetFormatText(Tools.GetStringAttribute(Node, "Format"));
            string Value;
            switch (Tpye)
            {
                case "自由":
                    AddItem(TargetRoot, Title, Content, Style, Align, ColSpan, Format, ref ErrDesc);
                    break;
                case "参数":
                    Value = GetSysPara(Content, ref ErrDesc);
                    AddItem(TargetRoot, Title, Value, Style, Align, ColSpan, Format, ref ErrDesc);
                    break;
                case "子表":
                    Value = GetStringColumnValue(row, Content, Format, ref ErrDesc);
                    AddItem(TargetRoot, Title, Value, Style, Align, ColSpan, Format, ref ErrDesc);
                    break;
                default:
                    Value = GetDataSetItemContent(ds, Tpye, Content, Format, ref ErrDesc);
                    AddItem(TargetRoot, Title, Value, Style, Align, ColSpan, Format, ref ErrDesc);
                    break;
            }


        }

        /// <summary>
        /// 从数据集数据集数据行中获取列值，并返回字符值。
        /// </summary>
        /// <param name="row"></param>
        /// <param name="sFieldName"></param>
        /// <param name="sFormat"></param>
        /// <returns>字符值</returns>
        private static string GetStringColumnValue(DataRow row, string sFieldName, string sFormat, ref string ErrDesc)
        {
            string sValue = "";
            // DBNull gives an empty string. A non-empty format applies only to IFormattable
            // values, using the current culture since no provider is passed; for example, 3.5 with
            // 0.00 gives 3.50. Any exception, including a null row outside a Cycle or an unknown
            // column, is swallowed and yields an empty string.
            try
            {
                if (!Convert.IsDBNull(row[sFieldName]))
                {
                    if (sFormat != null && sFormat.Length > 0)
                    {
                        if (row[sFieldName] is IFormattable)
                        {
                            sValue = ((IFormattable)row[sFieldName]).ToString(sFormat, null);
                        }
                        else
                        {
                            sValue = row[sFieldName].ToString();
                        }
                    }
                    else
                    {
                        sValue = row[sFieldName].ToString();
                    }
                }
            }
            catch
            {
            }
            return sValue;
        }

        /// <summary>
        /// 返回数据集指定表中指定列的第一行数据值
        /// </summary>
        /// <param name="ds"></param>
        /// <param name="sFieldName"></param>
        /// <param name="sFormat"></param>
        /// <param name="sTableName"></param>
        /// <returns>数据集指定表中指定列的第一行数据值。</returns>
        private static string GetDataSetItemContent(DataSet ds, string sTableName, string sFieldName, string sFormat, ref string ErrDesc)
        {
            string sValue = "";
            try
            {
                // Only the first row is read. A missing table, an empty table or a missing column
                // throws, and the empty catch turns that into an empty string, as DBNull also
                // does.
                object oValue = ds.Tables[sTableName].Rows[0][sFieldName];
                if (!Convert.IsDBNull(oValue))
                {
                    if (sFormat != null && sFormat.Length > 0)
                    {
                        if (oValue is IFormattable)
                        {
                            sValue = ((IFormattable)oValue).ToString(sFormat, null);
                        }
                        else
                        {
                            sValue = oValue.ToString();
                        }
                    }
                    else
                    {
                        sValue = oValue.ToString();
                    }
                }
            }
            catch
            {
            }
            return sValue;
        }

        private static string GetSysPara(string sSysParaName, ref string ErrDesc)
        {
            try
            {
                // Any exception from the lookup or from ToString, for example on a null result,
                // yields an empty string.
                return SysPara.GetSysPara(sSysParaName).ToString();
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Writes one item element with title, type taken from the template's Style, align, colspan
        /// and value attributes, appending it to Root in document order.
        /// </summary>
        private static void AddItem(XmlElement Root, string sTitle, string sValue, string sType, string sAlign, string sColSpan, string Format, ref string ErrDesc)
        {
            XmlElement Item = Root.OwnerDocument.CreateElement("item");

            Item.SetAttribute("title", sTitle);
            Item.SetAttribute("type", sType);
            Item.SetAttribute("align", sAlign);
            if (sColSpan != "0" | sColSpan != "")
            {
                Item.SetAttribute("colspan", sColSpan);
            }
            // A non-empty format is applied again through FormatValue, so a value already
            // formatted by the column readers is parsed and reformatted. For numbers this is
            // stable: 3.50 with 0.00 stays 3.50.
            if (Format.Length > 0)
            {
                sValue = FormatValue(Format, sValue);
            }
            Item.SetAttribute("value", sValue);
            Root.AppendChild(Item);

        }

        /// <summary>
        /// Tries the text as a double, then as a DateTime, both in the current culture, and formats
        /// the first that parses. Text that is neither, such as ABC, is returned unchanged. Because
        /// numbers are tried first, numeric text never reaches the date branch; for example, 12.5
        /// with 0.00 gives 12.50.
        /// </summary>
        private static string FormatValue(string sFormat, string sValue)
        {
            if (sValue.Length == 0)
            {
                return sValue;
            }
            if (sFormat.Length == 0)
            {
                return sValue;
            }
            double doubleValue = 0;
            if (double.TryParse(sValue, out doubleValue))
            {
                return doubleValue.ToString(sFormat);
            }

            DateTime dtimeValue = DateTime.Now;
            if (DateTime.TryParse(sValue, out dtimeValue))
            {
                return dtimeValue.ToString(sFormat);
            }

            return sValue;
        }

        /// <summary>
        /// Version 1 builds layout XML from the template; version 2 sends the key to the print
        /// library as a non-first print. The Trace lines record which path ran.
        /// </summary>
        public static void Print(string templateName, string primaryKey)
        {
            if (IsPosPrintDesignVersion1 == true)
            {
                System.Diagnostics.Trace.WriteLine("Print V1");
                PrintV1(templateName, primaryKey);                     
            }
            else
            {
                System.Diagnostics.Trace.WriteLine("Print V2");
                PrintV2(templateName, primaryKey, false);
            }
        }


        /// <summary>
        /// The where condition reaches only the version 2 path, as WhereCondition; version 1
        /// ignores it.
        /// </summary>
        public static void Print(string templateName, string primaryKey, string whereCondition)
        {
            
            if (IsPosPrintDesignVersion1 == true)
            {
                System.Diagnostics.Trace.WriteLine("Print V1");
                PrintV1(templateName, primaryKey);
            }
            else
            {
                System.Diagnostics.Trace.WriteLine("Print V2");
                PrintV2(templateName, primaryKey,whereCondition);
            }
            
        }

        /// <summary>
        /// 获取当前的零售打印设计是旧方式还是新方式
        /// </summary>
        public static bool IsPosPrintDesignVersion1
        {
            get
            {
                //1为老设计，2：新设计
                if (SysPara.GetString("PosPrintDesignVersion", "1") == "1")
                {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Wraps the key in a fresh table and prints it as a non-first print.
        /// </summary>
        private static void PrintV2(string templateName, string primaryKey)
        {
            Hashtable parameter = new Hashtable();
            parameter.Add("PrimaryKey", primaryKey);
            PrintV2(templateName, parameter, false);
        }
        /// <summary>
        /// Puts WhereCondition beside PrimaryKey in a fresh table.
        /// </summary>
        private static void PrintV2(string templateName, string primaryKey, string whereCondition)
        {
            Hashtable parameter = new Hashtable();
            parameter.Add("PrimaryKey", primaryKey);
            parameter.Add("WhereCondition", whereCondition);
            PrintV2(templateName, parameter, false);
        }
        /// <summary>
        /// Sets IsFirstPrint in the table; the three-argument PrintV2 then sets it again from the
        /// same flag, so the two agree.
        /// </summary>
        private static void PrintV2(string templateName, string primaryKey, bool isFirstPrint)
        {
            Hashtable parameter = new Hashtable();
            parameter.Add("PrimaryKey", primaryKey);
            if (isFirstPrint)
            {
                parameter.Add("IsFirstPrint", "1");
            }
            else
            {
                parameter.Add("IsFirstPrint", "0");
            }
            PrintV2(templateName, parameter, isFirstPrint);
        }

        /// <summary>
        /// Fills the print arguments from system parameters and adds store details and number
        /// formats to the caller's table, changing it in place. Every key is added with
        /// Hashtable.Add, which throws ArgumentException on a duplicate. So the table must not
        /// already hold MoneyFormat, PriceFormat, QuantityFormat, StoreName, StorePhone,
        /// StoreAddress, OperatorName, VipPointFormat or IsFirstPrint, and one table cannot be
        /// printed twice; SecondPrimaryKey alone may be supplied.
        /// </summary>
        public static void PrintV2(string templateName, Hashtable parameters)
        {
            UFIDA.Retail.RetailPrint.PosPrintArgs args = new UFIDA.Retail.RetailPrint.PosPrintArgs();
            args.ConnectionString = SysPara.ConnectionString;
            args.PrinterName = SysPara.GetString("PosPrintName");
            args.MultiPrinterNames = SysPara.GetString("MultiPrinterNames");
            args.TemplateName = templateName;
            if (!parameters.Contains("SecondPrimaryKey"))
            {
                parameters.Add("SecondPrimaryKey", string.Empty);
            }
            parameters.Add("MoneyFormat", SysPara.FormatMoney());
            parameters.Add("PriceFormat", SysPara.FormatPrice());
            parameters.Add("QuantityFormat", SysPara.FormatQuantity());
            parameters.Add("StoreName", SysPara.GetString("StoreName"));
            parameters.Add("StorePhone", SysPara.GetString("StorePhone"));
            parameters.Add("StoreAddress", SysPara.GetString("StoreAddress"));
            parameters.Add("OperatorName", SysPara.GetString("OperatorName"));
            parameters.Add("VipPointFormat", SysPara.FormatVIPPoint());
            // This overload always marks the print as not first.
            parameters.Add("IsFirstPrint","0");//IsFirstPrint=1表示是第一次打印
            args.Parameters = parameters;
            UFIDA.Retail.RetailPrint.PosPrint.PrintReceipt(args);
        }

        /// <summary>
        /// Same as the two-argument form, except that IsFirstPrint is added or overwritten from
        /// isFirstPrint, so a caller may pre-fill it. The other added keys must still be absent.
        /// </summary>
        public static void PrintV2(string templateName, Hashtable parameters, bool isFirstPrint)
        {
            UFIDA.Retail.RetailPrint.PosPrintArgs args = new UFIDA.Retail.RetailPrint.PosPrintArgs();
            args.ConnectionString = SysPara.ConnectionString;
            args.PrinterName = SysPara.GetString("PosPrintName");
            args.MultiPrinterNames = SysPara.GetString("MultiPrinterNames");
            args.TemplateName = templateName;
            if (!parameters.Contains("SecondPrimaryKey"))
            {
                parameters.Add("SecondPrimaryKey", string.Empty);
            }
            parameters.Add("MoneyFormat", SysPara.FormatMoney());
            parameters.Add("PriceFormat", SysPara.FormatPrice());
            parameters.Add("QuantityFormat", SysPara.FormatQuantity());
            parameters.Add("StoreName", SysPara.GetString("StoreName"));
            parameters.Add("StorePhone", SysPara.GetString("StorePhone"));
            parameters.Add("StoreAddress", SysPara.GetString("StoreAddress"));
            parameters.Add("OperatorName", SysPara.GetString("OperatorName"));
            parameters.Add("VipPointFormat", SysPara.FormatVIPPoint());
            if (isFirstPrint)
            {
                if (!parameters.ContainsKey("IsFirstPrint"))
                {
                    parameters.Add("IsFirstPrint", "1");
                }
                else
                {
                    parameters["IsFirstPrint"] = "1";
                }
            }
            else
            {
                if (!parameters.ContainsKey("IsFirstPrint"))
                {
                    parameters.Add("IsFirstPrint", "0");
                }
                else
                {
                    parameters["IsFirstPrint"] = "0";
                }
            }
            args.Parameters = parameters;
            UFIDA.Retail.RetailPrint.PosPrint.PrintReceipt(args);
        }
        public static void Print(string templateName, Hashtable parameters)
        {
            // Always takes the version 2 path as a non-first print, whatever the design setting.
            // The table gets the same added keys, so it must be fresh.
            PrintV2(templateName, parameters, false);
        }

        private static void PrintV1(string templateName, string primaryKey)
        {
            string errDesc = string.Empty;
            // Builds the layout XML and passes the text, which is empty when the build failed, to
            // PrintLSDReceipt.
            string xmlDataText = GetPrintLSReceiptXML(primaryKey, templateName, ref errDesc);

            UFIDA.Retail.RetailPrint.PosPrint.PrintLSDReceipt(xmlDataText);
        }

        /// <summary>
        /// 打印销售小票(系统根据SysPara表的StubNum决定打印条数)
        /// </summary>
        /// <param name="templateName"></param>
        /// <param name="primaryKey"></param>
        public static void SaleBillPrint(string templateName, string primaryKey)
        {
            // Version 1 prints once through the template builder; version 2 prints the
            // StubNum-driven copies with no special printer.
            if (IsPosPrintDesignVersion1 == true)
            {
                SaleBillPrintV1(templateName, primaryKey);
            }
            else
            {
                SaleBillPrintV2(templateName, primaryKey, "");
            }
        }

        /// <summary>
        /// isFirstPrint is used only by the version 2 path.
        /// </summary>
        public static void SaleBillPrint(string templateName, string primaryKey, bool isFirstPrint)
        {
            if (IsPosPrintDesignVersion1 == true)
            {
                SaleBillPrintV1(templateName, primaryKey);
            }
            else
            {
                SaleBillPrintV2(templateName, primaryKey, "", isFirstPrint);
            }
        }
 

        private static void SaleBillPrintV2(string templateName, string PrimaryKey, string specialPrinter,bool isFirstPrint)
        {
            // Prints one copy when StubNum is 0, otherwise StubNum + 1 copies. For example,
            // StubNum 2 gives three prints: the first with an empty StubName, then GetStubValue(1,
            // 2) and GetStubValue(2, 2). A new table is built per copy because PrintV2 adds keys
            // with Add. SpecialTemplate repeats the template name only when a special printer is
            // given.
            int StubNum = SysPara.GetInteger("StubNum", 0);
            string StubValue = "";
            if (StubNum.Equals(0))
            {
                Hashtable parameters = new Hashtable();
                parameters.Add("PrimaryKey", PrimaryKey);
                parameters.Add("SpecialPrinter", specialPrinter);
                if (!string.IsNullOrEmpty(specialPrinter))
                {
                    parameters.Add("SpecialTemplate", templateName);
                }
                else
                {
                    parameters.Add("SpecialTemplate","");
                }
                parameters.Add("StubName", "");
                PrintV2(templateName, parameters, isFirstPrint);
            }
            else
            {
                for (int i = 0; i <= StubNum; i++)
                {
                    Hashtable parameters = new Hashtable();
                    parameters.Add("PrimaryKey", PrimaryKey);
                    StubValue = UFIDA.Retail.RetailPrint.PrintControl.Instance.GetStubValue(i, StubNum);
                    parameters.Add("SpecialPrinter", specialPrinter);
                    if (!string.IsNullOrEmpty(specialPrinter))
                    {
                        parameters.Add("SpecialTemplate", templateName);
                    }
                    else
                    {
                        parameters.Add("SpecialTemplate", "");
                    }
                    parameters["StubName"] = StubValue;
                    if (i.Equals(0))
                    {
                        parameters["StubName"] = "";
                    }
                    PrintV2(templateName, parameters, isFirstPrint);
                    // Label and kitchen templates print a single copy with an empty StubName,
                    // regardless of StubNum.
                    if (templateName.Equals("LSDPrintLabel") || templateName.Equals("LSDPrintKitchen"))
                    {
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// specialPrinter is used only by the version 2 path.
        /// </summary>
        public static void SaleBillPrint(string templateName, string primaryKey, string specialPrinter)
        {
            if (IsPosPrintDesignVersion1 == true)
            {
                SaleBillPrintV1(templateName, primaryKey);
            }
            else
            {
                SaleBillPrintV2(templateName, primaryKey,specialPrinter);
            }
        }

        /// <summary>
        /// 老的打印方法
        /// </summary>
        /// <param name="templateName"></param>
        /// <param name="primaryKey"></param>
        private static void SaleBillPrintV1(string templateName, string primaryKey)
        {
            // Shows a warning box and stops on the builder's error text, then on empty XML, and
            // shows another when DoPOSPrint throws; the exception itself is discarded.
            string errDesc = "";
            string xmlDataText = GetPrintLSReceiptXML(primaryKey, templateName, ref errDesc);

            // The error check comes first because a failed build returns an empty string with
            // ErrDesc set, so the specific error is the one shown.
            if (errDesc != "")
            {
                RetailMessageBox.Show(errDesc, UFIDA_Retail_Components.RES_STR_INFO_0159, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            if (xmlDataText == "")
            {
                RetailMessageBox.Show(UFIDA_Retail_Components.RES_STR_INFO_0160, UFIDA_Retail_Components.RES_STR_INFO_0159, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            try
            {
                UFIDA.Retail.RetailPrint.PrintControl.Instance.DoPOSPrint(xmlDataText);
            }
            catch 
            {
                RetailMessageBox.Show(UFIDA_Retail_Components.RES_STR_INFO_0161, UFIDA_Retail_Components.RES_STR_INFO_0159, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        private static void SaleBillPrintV2(string templateName, string PrimaryKey)
        {
            // Prints with no special printer.
            SaleBillPrintV2(templateName, PrimaryKey, "");
        }

        private static void SaleBillPrintV2(string templateName, string PrimaryKey, string specialPrinter)
        {
            // Uses the same copy logic as the four-argument form, but goes through the
            // two-argument PrintV2, which marks every copy as not first.
            int StubNum = SysPara.GetInteger("StubNum", 0);
            string StubValue = "";
            if (StubNum.Equals(0))
            {
                Hashtable parameters = new Hashtable();
                parameters.Add("PrimaryKey", PrimaryKey);
                parameters.Add("SpecialPrinter", specialPrinter);
                if (!string.IsNullOrEmpty(specialPrinter))
                {
                    parameters.Add("SpecialTemplate", templateName);
                }
                else
                {
                    parameters.Add("SpecialTemplate", "");
                }
                parameters.Add("StubName", "");
                PrintV2(templateName, parameters);
            }
            else
            {
                for (int i = 0; i <= StubNum; i++)
                {
                    Hashtable parameters = new Hashtable();
                    parameters.Add("PrimaryKey", PrimaryKey);
                    StubValue = UFIDA.Retail.RetailPrint.PrintControl.Instance.GetStubValue(i,StubNum);
                    parameters.Add("SpecialPrinter", specialPrinter);
                    if (!string.IsNullOrEmpty(specialPrinter))
                    {
                        parameters.Add("SpecialTemplate", templateName);
                    }
                    else
                    {
                        parameters.Add("SpecialTemplate", "");
                    }
                    parameters["StubName"] = StubValue;
                    if (i.Equals(0))
                    {
                        parameters["StubName"] = "";
                    }
                    PrintV2(templateName, parameters);
                    if (templateName.Equals("LSDPrintLabel") || templateName.Equals("LSDPrintKitchen"))
                    {
                        break;
                    }
                }
            }
        }
    }
}
