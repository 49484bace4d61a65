/*
 * Fetches item balances for a warehouse from a distribution system's web service and turns them
 * into serialized DataSet bytes. GetServiceIP reads the service host from a connection-parameter
 * row. CreateQueryXml builds a getItemBalanceForRetail request from the OrgID, Items, ItemTypes
 * and Warehouse members. GetResultXml(string) sends a query string to the service and hands the
 * reply to the private parser, which maps each reply Row into a twelve-column table whose shape is
 * fixed in code. GetBlankResultXml yields that same table with no rows. A failed service call
 * throws, while reply parsing errors land in the ErrorMessage member.
 */
using DrpStocksWebservices;
using System;
using System.Data;
using System.Linq;
using System.Web;
using System.Xml;
using UFIDA.Retail.Utility;

public class DRP860RequireStocksBackSystemAgent : RequireStocksBackSystemAgent
{
    public DRP860RequireStocksBackSystemAgent()
    {
    }

    public override string GetServiceIP()
    {
        // The row is read through the CDXS connection (the false flag), not the back-office one.
        // With no matching row the result is null, which makes GetResultXml return null.
        string commandText = "select value from connparam where id='9B06A7F7-E663-4E49-B74E-3D9A27B690FC' and name='ServerName'";
        return DatabaseUtility.ExecuteScalar(commandText,false);
    }

    public override string CreateQueryXml()
    {
        // The request nests as DRPServices > Service > (Settings, RefData > Data). Data carries
        // the function name and target org and holds three filter Row elements, one each for
        // items, item types and warehouse.
        XmlDocument xml = new XmlDocument();
        XmlElement serverRoot = xml.CreateElement("DRPServices");

        XmlElement service = xml.CreateElement("Service");
        XmlElement settings = xml.CreateElement("Settings");
        XmlElement username = xml.CreateElement("Username");
        XmlAttribute username_value = xml.CreateAttribute("Value");
        // Username and Password are sent with empty Value attributes; no credentials come from
        // this class.
        username_value.Value = "";
        username.Attributes.Append(username_value);
        XmlElement password = xml.CreateElement("Password");
        XmlAttribute password_value = xml.CreateAttribute("Value");
        password_value.Value = "";
        password.Attributes.Append(password_value);

        XmlElement refData = xml.CreateElement("RefData");
        XmlElement data = xml.CreateElement("Data");
        XmlAttribute functionNO = xml.CreateAttribute("FunctionNO");
        functionNO.Value = "getItemBalanceForRetail";
        data.Attributes.Append(functionNO);
        XmlAttribute baseDataTargetOrgID = xml.CreateAttribute("BaseDataTargetOrgID");
        // OrgID is copied unchanged into the attribute.
        baseDataTargetOrgID.Value = OrgID;
        data.Attributes.Append(baseDataTargetOrgID);

        //<Row Filter="ItemID" Value="(9762000,9763000,9764000)" />
        XmlElement Itemrow = xml.CreateElement("Row");
        XmlAttribute ItemrowFilter = xml.CreateAttribute("Filter");
        ItemrowFilter.Value = "ItemID";
        Itemrow.Attributes.Append(ItemrowFilter);
        // A comma list is wrapped in parentheses, e.g. Items "9762000,9763000" becomes
        // "(9762000,9763000)", while an empty Items stays empty. The member itself is overwritten,
        // so Items holds the wrapped form afterwards.
        if (Items != "")
        {
            Items = string.Format("({0})", Items);
        }
        XmlAttribute ItemrowFilterValue = xml.CreateAttribute("Value");
        ItemrowFilterValue.Value = Items;
        Itemrow.Attributes.Append(ItemrowFilterValue);

        XmlElement ItemTyperow = xml.CreateElement("Row");      
        XmlAttribute picTyperowFilter = xml.CreateAttribute("Filter");
        picTyperowFilter.Value = "ItemTypeID";
        ItemTyperow.Attributes.Append(picTyperowFilter);
        XmlAttribute picTyperowFilterValue = xml.CreateAttribute("Value");
        // Unlike Items, ItemTypes and Warehouse are passed without parentheses.
        picTyperowFilterValue.Value = ItemTypes;
        ItemTyperow.Attributes.Append(picTyperowFilterValue);

        XmlElement WarehouseRow = xml.CreateElement("Row");
        XmlAttribute WarehouseIDFilter = xml.CreateAttribute("Filter");
        WarehouseIDFilter.Value = "WarehouseID";
        WarehouseRow.Attributes.Append(WarehouseIDFilter);
        XmlAttribute WarehouseIDvalue = xml.CreateAttribute("Value");
        WarehouseIDvalue.Value = Warehouse;
        WarehouseRow.Attributes.Append(WarehouseIDvalue);

        settings.AppendChild(username);
        settings.AppendChild(password);

        data.AppendChild(Itemrow);
        data.AppendChild(ItemTyperow);
        data.AppendChild(WarehouseRow);

        refData.AppendChild(data);

        service.AppendChild(settings);
        service.AppendChild(refData);


        serverRoot.AppendChild(service);

        // serverRoot is never appended to xml, but OuterXml still serializes the element and its
        // whole subtree; the returned string carries no XML declaration.
        return serverRoot.OuterXml;
    }

    public override byte[] GetResultXml(string sInXml)
    {
        // Returns null without calling the service when no warehouse is set or no server name is
        // configured; ErrorMessage is not set on these paths.
        if (string.IsNullOrEmpty(this.Warehouse))
        {
            return null;
        }

        string serverName = GetServiceIP();
        if (string.IsNullOrEmpty(serverName))
        {
            return null;
        }

        string sOutXMl = string.Empty;
        string posURL = null;

        UFIDA.Retail.Utility.Tracer.WriteLine("开始从分销系统查询库存...");
        IECHService ws = new IECHService();
        // Timeout is in milliseconds, so a call waits up to 30 seconds.
        ws.Timeout = 30000;
        UFIDA.Retail.Utility.Tracer.WriteLine("服务地址：" + serverName);
        posURL = string.Format("{0}/DRPWebService/U8DRP_IExchange.asmx", serverName);
        if (!posURL.StartsWith("http://"))
        {
            posURL = "http://" + posURL;
        }
        UFIDA.Retail.Utility.Tracer.WriteLine("分销服务地址：" + posURL);
        ws.Url = posURL;
        try
        {

            sOutXMl = ws.TemplateGetXML(sInXml);

            UFIDA.Retail.Utility.Tracer.WriteLine("从分销系统查询库存完成。");
        }
        catch (Exception ex)
        {
            UFIDA.Retail.Utility.Tracer.WriteLine("从分销系统查询库存失败：" + ex.Message);
            // Only the message is kept: the service exception is replaced by a plain Exception,
            // which callers receive instead of a null result.
            throw new Exception("从分销查询库存失败：" + ex.Message);
        }

        // ErrorMessage is passed by reference, so a parse or serialization error is written
        // straight into that member while the return value is null.
        return this.GetResultXml(sOutXMl, ref this.ErrorMessage);
    }

    /// <summary>
    /// Builds a table with fchrItemID and fchrFree1 through fchrFree10 as strings and flotQuantity
    /// as Single, then fills one DataRow per reply Row.
    /// </summary>
    private byte[] GetResultXml(string xml, ref string strError)
    {
        DataSet set = new DataSet();

        DataTable storeTable = new DataTable();

        DataColumn column = new DataColumn();
        column.ColumnName = "fchrItemID";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree1";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree2";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree3";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree4";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree5";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree6";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree7";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree8";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree9";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree10";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "flotQuantity";
        // Because the column is Single, the quantity text from the reply is converted on
        // assignment. For example, "12.5" is stored as 12.5, while non-numeric text throws and
        // ends up in strError.
        column.DataType = Type.GetType("System.Single");
        storeTable.Columns.Add(column);

        try
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(xml);

            // The path is relative to the document, so the reply's root element must be named
            // Data. Any other root yields no rows and an empty table.
            XmlNodeList skuNodes = xmlDoc.SelectNodes("Data/Row");

            foreach (XmlNode skuNode in skuNodes)
            {
                DataRow dr = storeTable.NewRow();

                XmlNodeList nodes = skuNode.ChildNodes;
                foreach (XmlNode node in nodes)
                {
                    // Each child element names its column and supplies the cell through its Value
                    // attribute, e.g. <fchrItemID Value="A1"/> sets fchrItemID to A1. A child
                    // whose name is not one of the twelve columns, or that lacks Value, throws and
                    // aborts the whole parse. Columns with no matching child stay DBNull.
                    dr[node.Name] = node.Attributes["Value"].Value;
                }

                storeTable.Rows.Add(dr);
            }

            set.Tables.Add(storeTable);

            // The table, even when empty, is added to the set before serialization, so the bytes
            // always carry the schema.
            return NetworkUtility.GetBytesFromDataSet(set, ref strError);
        }
        catch (Exception ex)
        {
            strError = ex.Message;
            return null;
        }
    }

    /// <summary>
    /// Uses the same twelve-column schema as the reply parser but adds no rows, so the serialized
    /// set describes an empty result.
    /// </summary>
    private byte[] GetBlankResultXml(string xml, ref string strError)
    {
        DataSet set = new DataSet();

        DataTable storeTable = new DataTable();

        DataColumn column = new DataColumn();
        column.ColumnName = "fchrItemID";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree1";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree2";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree3";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree4";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree5";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree6";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree7";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree8";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree9";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "fchrFree10";
        column.DataType = Type.GetType("System.String");
        storeTable.Columns.Add(column);

        column = new DataColumn();
        column.ColumnName = "flotQuantity";
        column.DataType = Type.GetType("System.Single");
        storeTable.Columns.Add(column);

        try
        {

            set.Tables.Add(storeTable);

            return NetworkUtility.GetBytesFromDataSet(set, ref strError);
        }
        catch (Exception ex)
        {
            strError = ex.Message;
            return null;
        }
    }
}
