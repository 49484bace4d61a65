/*
 * Fetches stock balances for given warehouses and items from an external NC service over HTTP and
 * returns them in the shared store-stock DataSet schema. GetStoreStocks runs the steps in order.
 * First the service address is read from connparam. Next the arguments become a ufinterface
 * request, with local IDs mapped to NC codes through CodeIDForNC. Then the request is POSTed, and
 * finally the reply's billbody is loaded, its columns are renamed to local field names, and it is
 * merged into the schema.
 */
using System;
using System.Text;
using System.IO;
using System.Net;
using System.Data;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using System.Xml;
using UFIDA.Retail.Utility;

public class NCBackSystemAgent : BackSystemAgent
{
    public NCBackSystemAgent()
        : base()
    {
    }

    public override System.Data.DataSet GetStoreStocks(StoreStocksBackSystemArgs args)
    {
        string serviceUrl = this.GetServiceUrl();
        string queryXml = this.GetQueryXml(args);
        Tracer.WriteLine("查询条件：" + queryXml);
        // An empty string from GetQueryXml means the warehouse, store or item argument was
        // missing, so null is returned before any network call.
        if (string.IsNullOrEmpty(queryXml)) return null;
        string resultXml = this.Query(serviceUrl, queryXml);
        DataSet ds = this.GetStoreStocksDataSet(resultXml);

        return ds;
    }

    #region 取查询参数

    /// <summary>
    /// Returns whatever ExecuteScalar gives for this fixed connparam row. An empty or null value
    /// makes GetServiceUrl return null.
    /// </summary>
    private string GetServiceIP()
    {
        string sql = "select value from connparam where id='9D043D9A-988E-4090-8A1A-BC8A23A299EF' and name='ServerName'";
        return DatabaseUtility.ExecuteScalar(sql, false);
    }

    private string GetServiceUrl()
    {

        Tracer.WriteLine("取NC服务地址");
        string serviceIP = GetServiceIP();
        if (string.IsNullOrEmpty(serviceIP))
        {
            return null;
        }
        string serviceURL = string.Format("{0}/service/XChangeServlet", serviceIP);
        if (!serviceURL.StartsWith("http://"))
        {
            serviceURL = "http://" + serviceURL;
        }
        Tracer.WriteLine("NC服务地址" + serviceURL);
        return serviceURL;
    }

    /// <summary>
    /// Reads the ServerName of a different connparam row from the one GetServiceIP uses.
    /// </summary>
    private string GetServerName()
    {
        string sql = "select value from connparam where id='8C6729EA-B9BF-42B6-AB28-35851B3648D4' and name='ServerName'";
        string name = DatabaseUtility.ExecuteScalar(sql, false);
        return name;
    }

    private string GetQueryXml(StoreStocksBackSystemArgs args)
    {
        Tracer.WriteLine("取查询条件");

        string fchrStoreWHCode = args.AdjacentStoreIDs;//仓库编码
        if (string.IsNullOrEmpty(fchrStoreWHCode))
        {
            Tracer.WriteLine("查询仓库为空");
            return string.Empty;
        }
        string fchrStoreCode = args.OrgID;//门店编码
        if (string.IsNullOrEmpty(fchrStoreCode))
        {
            Tracer.WriteLine("查询机构为空");
            return string.Empty;
        }
        string fchrItemCode = args.ItemIDs;//商品编码
        if (string.IsNullOrEmpty(fchrItemCode))
        {
            Tracer.WriteLine("查询商品为空");
            return string.Empty;
        }
        // Reads the Account value from the same connparam row that supplies the service address.
        string countSql = "SELECT value FROM connparam WHERE name='Account' AND id='9D043D9A-988E-4090-8A1A-BC8A23A299EF'";

        string account = DatabaseUtility.ExecuteScalar(countSql, false);//账套编码

        // This one instance, initialised once with the store ID, maps the warehouses, the items
        // and the store itself.
        CodeIDForNC codeItem = new CodeIDForNC();
        codeItem.Init(fchrStoreCode);
        if (!string.IsNullOrEmpty(fchrStoreWHCode))
        {
            fchrStoreWHCode = fchrStoreWHCode.Replace("'", "");
            // Example: 'W1','W2' loses its quotes, splits into W1 and W2, each is mapped, and the
            // mapped codes are rejoined in the same quoted, comma-separated form.
            string[] strIDs = fchrStoreWHCode.Split(',');
            for (int i = 0; i < strIDs.Length; i++)
            {
                // Uses the two-argument overload. The first argument is itself a mapping of the
                // warehouse's account ID, and the raw warehouse ID goes second.
                strIDs[i] = codeItem.RMID2NCCode(codeItem.RMID2NCCode(codeItem.GetWarehouseAccountID(strIDs[i])), strIDs[i]);
            }
            fchrStoreWHCode = "'" + string.Join("','", strIDs) + "'";
        }
        if (!string.IsNullOrEmpty(fchrItemCode))
        {
            fchrItemCode = fchrItemCode.Replace("'", "");
            string[] strIDs = fchrItemCode.Split(',');
            for (int i = 0; i < strIDs.Length; i++)
            {
                strIDs[i] = codeItem.RMID2NCCode(strIDs[i]);
            }
            fchrItemCode = "'" + string.Join("','", strIDs) + "'";
        }
        // Slots {0} to {6} take the account, the warehouse list, the item list, an empty
        // cinvclassid, a fixed markid, the store's NC code and the zero-quantity flag.
        string strCountXML = @"<?xml version=""1.0"" encoding=""utf-8"" ?><ufinterface account=""{0}"" billtype=""U8RMLoadCond"" filename="""" isexchange=""Y"" proc=""add"" receiver=""0001"" replace=""Y"" roottag="""" sender=""U8RM"" subbilltype=""""> <bill><billhead>"
                            + "<cwarehouseid>{1}</cwarehouseid><cinvbaseid>{2}</cinvbaseid>"
                            + "<cinvclassid>{3}</cinvclassid><markid>{4}</markid>"
                            + "<pk_corp>{5}</pk_corp><showquantityiszero>{6}</showquantityiszero>"
                            + "<bnotshowspace>Y</bnotshowspace></billhead></bill></ufinterface>";

        // Every value is escaped because it lands in element text. The quoted lists therefore
        // travel as &apos;…&apos;, which an XML parser reads back as the original quotes.
        return string.Format(strCountXML
            , SecurityElement.Escape(account), SecurityElement.Escape(fchrStoreWHCode), SecurityElement.Escape(fchrItemCode), ""
            , "C0C100E5-2785-4116-BB95-B9C44807D122"
            , SecurityElement.Escape(codeItem.RMID2NCCode(fchrStoreCode))
            , SecurityElement.Escape(Convert.ToString(args.ShowQuantityIsZero)));
    }

    /// <summary>
    /// Looks up an organisation code by account ID, with the quote-escaped ID placed in the SQL
    /// literal. ExecuteScalar is called here without the false argument the connparam lookups pass.
    /// </summary>
    private string GetOrgCode(string orgID)
    {
        string sql = string.Format("SELECT fchrOrgCode FROM Organization WHERE fchrAccountID='{0}'", EscapeSqlValue(orgID));
        string orgCode = DatabaseUtility.ExecuteScalar(sql);
        return orgCode;
    }

    private static string EscapeSqlValue(string value)
    {
        return value == null ? null : value.Replace("'", "''");
    }

    #endregion

    #region 调NC服务

    /// <summary>
    /// Posts the request synchronously with a 30-second timeout and returns the body text. Any
    /// exception, including an HTTP error status or a null URL, is logged and gives null.
    /// </summary>
    private string Query(string serviceUrl, string queryXml)
    {
        Tracer.WriteLine("开始从NC5X查询数据...");
        Tracer.WriteLine(queryXml);
        Stream stream = null;
        try
        {
            //创建Web访问对象
            HttpWebRequest myRequest = (HttpWebRequest)WebRequest.Create(serviceUrl);
            myRequest.Method = "POST";
            myRequest.ContentType = "text/xml";
            myRequest.Timeout = 30000;

            //把XML数据转换为byte[]并写入请求流
            Stream newStream = myRequest.GetRequestStream();
            // The bytes come from Encoding.Default, which on .NET Framework is the system code
            // page.
            byte[] data = System.Text.Encoding.Default.GetBytes(queryXml);
            newStream.Write(data, 0, data.Length);
            newStream.Close();

            //接收HTTP回应
            WebResponse myResponse = myRequest.GetResponse();

            //转换回应为XML
            stream = myResponse.GetResponseStream();
            // StreamReader decodes the reply as UTF-8 unless a byte-order mark says otherwise.
            StreamReader streamReader = new StreamReader(stream);
            string resultXml = streamReader.ReadToEnd();

            Tracer.WriteLine("从NC5X查询数据完成。");
            Tracer.WriteLine(resultXml);

            stream.Close();
            streamReader.Close();
            return resultXml;
        }
        catch (Exception ex)
        {
            Tracer.WriteLine("从NC5X查询数据失败。");
            Logger.WriteLine(ex.Message);
            return null;
        }
        finally
        {
            // Also closes the stream on the failure path. Closing a stream that was already closed
            // on success is allowed.
            if (stream != null) stream.Close();
        }
    }

    private DataSet GetStoreStocksDataSet(string resultXml)
    {
        DataSet schemaDataSet = StoreStocksWebServiceHandlerHelper.GetStoreStocksSchemaDataSet();
        DataTable storeStocksTable = schemaDataSet.Tables[0];
        //加载XML数据
        XmlDocument xmlDocument = new XmlDocument();
        xmlDocument.LoadXml(resultXml);

        // The billbody must sit under three nested ufinterface elements. If it is absent, or
        // yields no table, null is returned instead of the empty schema.
        XmlNode rootNode = xmlDocument.SelectSingleNode("ufinterface/ufinterface/ufinterface/bill/billbody");
        if (rootNode == null)
        {
            return null;
        }

        DataSet curDataSet = new DataSet();
        // ReadXml infers the schema from the reply's tags, so columns carry NC's names and string
        // values.
        curDataSet.ReadXml(new StringReader(rootNode.OuterXml));
        if (curDataSet.Tables.Count == 0) return null;
        // Giving the table the schema table's name is what lets Merge match its rows to
        // storeStocksTable.
        curDataSet.Tables[0].TableName = storeStocksTable.TableName;

        // Renaming columns inside this loop is allowed because the collection itself is not
        // changed. Lower-casing makes tag case irrelevant, and unlisted columns keep their names
        // and are discarded by the merge.
        foreach (DataColumn column in curDataSet.Tables[0].Columns)
        {
            switch (column.ColumnName.ToLower())
            {
                case "unitcode": column.ColumnName = "fchrOrgCode"; break;
                case "unitname": column.ColumnName = "fchrOrgName"; break;
                case "storcode": column.ColumnName = "fchrStoreCode"; break;
                case "storname": column.ColumnName = "fchrStoreName"; break;
                case "invcode": column.ColumnName = "fchrItemCode"; break;
                case "invname": column.ColumnName = "fchrItemName"; break;
                case "measname": column.ColumnName = "fchrUnitName"; break;
                case "balancenum": column.ColumnName = "flotQuantity"; break;
                case "free1value": column.ColumnName = "fchrFree1"; break;
                case "free2value": column.ColumnName = "fchrFree2"; break;
                case "free3value": column.ColumnName = "fchrFree3"; break;
                case "free4value": column.ColumnName = "fchrFree4"; break;
                case "free5value": column.ColumnName = "fchrFree5"; break;
                case "free6value": column.ColumnName = "fchrFree6"; break;
                case "free7value": column.ColumnName = "fchrFree7"; break;
                case "free8value": column.ColumnName = "fchrFree8"; break;
                case "free9value": column.ColumnName = "fchrFree9"; break;
                case "free10value": column.ColumnName = "fchrFree10"; break;
                case "vbatchcode": column.ColumnName = "fchrBatchCode"; break;
                case "dvalidate": column.ColumnName = "fdtmProduceDate"; break;
            }
        }

        foreach (DataRow row in curDataSet.Tables[0].Rows)
        {
            // Throws if rows exist but no dvalidate column came back. An empty date string is
            // replaced by DBNull.
            if (string.IsNullOrEmpty(row["fdtmProduceDate"].ToString()))
            {
                row["fdtmProduceDate"] = DBNull.Value;
            }
        }

        // MissingSchemaAction.Ignore discards every incoming column or table the schema does not
        // define.
        schemaDataSet.Merge(curDataSet, true, MissingSchemaAction.Ignore);

        return schemaDataSet;
    }

    #endregion

}
