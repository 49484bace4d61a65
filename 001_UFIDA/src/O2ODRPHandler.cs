/*
 * Serves web-service requests from the distribution back end about e-commerce orders. GetResult
 * decrypts the query XML, reads fintType, StoreType and Language from its MyFilter fields, and
 * routes status queries to QueryECOrderStatus and shipping or termination to UpdateECOrder. These
 * build request XML either by XSLT (TransForDRP, with compiled stylesheets cached in the static
 * htXsltStyle) or from a fixed template (CreateBackUpdateXml). They send it through
 * GetResultFromBack or GetResultFromBackUsingIExchange to the host named by GetServiceIP, then let
 * O2OU8Handler update or check the local order. Errors travel as a WebSeriveResult/Error envelope
 * holding Base64 UTF-8 text, with plain text kept apart for the data log. GetResult should run
 * first on an instance, since it sets the languageType used for localized messages.
 */
using System;
using System.Collections;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;
using System.Xml.Xsl;
using System.IO;
using System.Net;
using System.Security;
using System.Text;

using DrpStocksWebservices;
using U8DrpU8Webservices;
using UFIDA.Retail.BackendSystem;
using U8RM_LanguageLib;
using UFIDA.Retail.DataExchange;
using UFIDA.Retail.Utility;

public class O2ODRPHandler : WebServiceHandlerBase
{
  /// <summary>
  /// Compiled stylesheets keyed by file path, shared by all instances and requests; lookups and
  /// inserts happen under a lock on SyncRoot so concurrent requests do not load the same path
  /// twice.
  /// </summary>
  public static Hashtable htXsltStyle = new Hashtable();
  DataSet dsStoredCard;
    GetMessage getms = new GetMessage();
    /// <summary>
    /// Language used for message lookups; it starts as zh-CN and is overwritten by each GetResult
    /// call, so the instance holds the latest request's language.
    /// </summary>
    string languageType = "zh-CN";
    public O2ODRPHandler()
	{
    }

    /// <summary>
    /// Entry point: the incoming string is DES-decrypted before parsing. fintType 0 or 3 goes to
    /// QueryECOrderStatus, and 1 or 2 goes to UpdateECOrder with the same arguments for franchise
    /// and other stores; any other type returns an empty string. A null from UpdateECOrder means
    /// success and is returned as is.
    /// </summary>
    public override string GetResult(string queryXml)
    {
        string operationType = string.Empty;
        string resultstr = "";

        string inXml = UFIDA.Retail.Utility.DESCryptoServiceHelper.Decrypt(queryXml);
        Tracer.WriteLine(inXml);
        operationType = GetQueryFieldValue(inXml, "fintType"); //1：代表从分销发起的电商订单发货 2：电商终止 0：代表电商发起的查询 3：分销中心在线查询电子订单状态
        string storeType = XmlHelper.GetQueryFieldValue(inXml, "StoreType");
        // An empty or absent Language filter falls back to zh-CN.
        languageType = GetQueryFieldValue(inXml, "Language");
        if (string.IsNullOrEmpty(languageType))
        {
            languageType = "zh-CN";
        }
        try
        {
            if (operationType == "0" || operationType == "3")
            {

                Tracer.WriteLine("分销后台终止接口：" + inXml);
                resultstr = QueryECOrderStatus(inXml);
                return resultstr;
            }
            if (operationType == "1" && storeType != "加盟店")
            {

                Tracer.WriteLine("分销后台终止接口：" + inXml);
                resultstr = UpdateECOrder(inXml, operationType);

                return resultstr;
            }

            // This branch and the previous one make the same call; the franchise distinction is
            // made inside UpdateECOrder and CreateBackUpdateXml.
            if (operationType == "2" || (operationType == "1" && storeType == "加盟店"))
            {
                Tracer.WriteLine("分销后台终止接口：" + inXml);
                resultstr = UpdateECOrder(inXml, operationType);
                return resultstr;
            }
            return "";
        }
        catch (Exception ex)
        {
            UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
            // Any exception, including XML parse failures, comes back as the Base64 error envelope
            // instead of being rethrown.
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// Doubles single quotes for use inside a SQL string literal; null stays null, which
    /// string.Format renders as an empty literal.
    /// </summary>
    private static string EscapeSql(string value)
    {
        return value == null ? null : value.Replace("'", "''");
    }

    /// <summary>
    /// Escapes XML special characters for attribute values; null becomes an empty string.
    /// </summary>
    private static string EscapeXmlAttribute(string value)
    {
        return value == null ? "" : SecurityElement.Escape(value);
    }

    /// <summary>
    /// Performs shipping (1) or termination (2) against the back end and then against the local
    /// order. Returns null on success or the error envelope otherwise; for termination, a non-empty
    /// result from O2OU8Handler is returned directly and is not written to the data log.
    /// </summary>
    private string UpdateECOrder(string inXml, string operationType)
    {
        string errorText = string.Empty;
        string error = string.Empty;
        string strOutXml = string.Empty;
        string strSql = string.Empty;
        string strLogID = string.Empty;
        string exchangeId = string.Empty;
        exchangeId = XmlHelper.GetQueryFieldValue(inXml, "ExchangeID");
        string storeType = XmlHelper.GetQueryFieldValue(inXml, "StoreType");
        //获取日志信息
        if (exchangeId != null && !string.IsNullOrEmpty(exchangeId))
        {
            strSql = "SELECT id,logenabled FROM dataitem WITH(NOLOCK) WHERE dataconsumerid='" + EscapeSql(exchangeId) + "' AND [name]='ECvouch'";
            DataTable dataTable = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(DatabaseUtility.GetCDXSConnectionString(), strSql);
            if (dataTable != null && dataTable.Rows.Count > 0)
            {
                DataRow dataRow = dataTable.Rows[0];
                if (dataRow["id"] != null)
                {
                    strLogID = dataRow["id"].ToString();
                    // logenabled is compared as text, so only a value whose string form is true in
                    // any letter case enables logging.
                    if (!string.IsNullOrEmpty(strLogID) && dataRow["logenabled"].ToString().ToLower() == "true")
                    {
                        BackSystemHelper.DataLogger = new DataItemLog(strLogID);
                    }
                }
            }
        }
        if (operationType == "1")
        {

            string dsPara = XmlHelper.GetQueryFieldValue(inXml, "dataset");
            // The dataset filter carries Base64 DataSet XML; invalid Base64 throws
            // FormatException, which GetResult turns into an error envelope.
            byte[] bytePara = Convert.FromBase64String(dsPara);

            MemoryStream streamPara = new MemoryStream(bytePara);
            DataSet ds = new DataSet();
            ds.ReadXml(streamPara);
            streamPara.Close();

            if (storeType != "加盟店")
            {
                // Non-franchise stores send the whole DataSet mapped by RM2SCM_ECOrder.xslt, while
                // franchise stores send only the C99 template with UpdateType 7.
                strOutXml = TransForDRP(ds, inXml, ref error, ref errorText);


                GetResultFromBack(strOutXml, ref error, ref errorText);
            }
            else
            {
                strOutXml = CreateBackUpdateXml(inXml);
                GetResultFromBack(strOutXml, ref error, ref errorText);
            }

            //电商发货更新ECOrder
            if (string.IsNullOrEmpty(error) && ds != null && ds.Tables.Contains("RetailVouch") && ds.Tables["RetailVouch"].Rows.Count > 0 && ds.Tables["RetailVouch"].Columns.Contains("fchrECOrderID") && ds.Tables["RetailVouch"].Rows[0]["fchrECOrderID"] != null && !string.IsNullOrEmpty(ds.Tables["RetailVouch"].Rows[0]["fchrECOrderID"].ToString()))
            {
                O2OU8Handler o2oU8Handler = new O2OU8Handler();
                o2oU8Handler.IsDRPRequest = true;
                o2oU8Handler.UpdateECOrder(ds, inXml, ref error, ref errorText);
            }
        }
        else if (operationType == "2")
        {
            // Termination always uses the template, which then carries UpdateType 5.
            strOutXml = CreateBackUpdateXml(inXml);
            GetResultFromBack(strOutXml, ref error, ref errorText);

            //终止ECOrder
            if (string.IsNullOrEmpty(error))
            {
                string fchrECOrderID = XmlHelper.GetQueryFieldValue(inXml, "fchrECOrderID");
                if (!string.IsNullOrEmpty(fchrECOrderID))
                {
                    O2OU8Handler o2oU8Handler = new O2OU8Handler();
                    o2oU8Handler.IsDRPRequest = true;
                    error = o2oU8Handler.UpdateECOrder(inXml, operationType);
                    if (!string.IsNullOrEmpty(error))
                    {
                        return error;
                    }
                }
            }
        }

        // The plain errorText goes to the log, while the envelope in error is what the caller
        // receives.
        if (!string.IsNullOrEmpty(error))
        {
            if (BackSystemHelper.DataLogger != null)
            {
                if (operationType == "1")
                {
                    BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.RM2MD, UFIDA.Retail.BackendSystem.LogStatus.RM, "在线调用电商订单发货返回错误", errorText);
                }
                else if (operationType == "2")
                {
                    BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.RM2MD, UFIDA.Retail.BackendSystem.LogStatus.RM, "在线终止电商订单返回错误", errorText);
                }
            }
            return error;
        }
        return null;
    }

    /// <summary>
    /// Runs two independent checks in order, the local order by ecOrderID and then the back-end
    /// order by drpECOrderID; either can stop with the 未发货 envelope, and an empty string means
    /// neither blocked.
    /// </summary>
    public string QueryECOrderStatus(string inXml)
    {
        string ecOrderID = XmlHelper.GetQueryFieldValue(inXml, "ecOrderID");
        string drpECOrderID = XmlHelper.GetQueryFieldValue(inXml, "drpECOrderID");
        if (!string.IsNullOrEmpty(ecOrderID))
        {
            O2OU8Handler o2oU8Handler = new O2OU8Handler();
            o2oU8Handler.IsDRPRequest = true;
            DataSet outDs = new DataSet();
            o2oU8Handler.QueryECOrderStatus(inXml, ref outDs);

            if (outDs != null)
            {
                // The local check applies only when exactly one retailvouch row comes back;
                // sysstatus is compared ignoring case, so shipped passes and Paid fails.
                if (outDs.Tables.Contains("retailvouch") && outDs.Tables["retailvouch"].Rows.Count == 1)
                {
                    if (string.Compare(outDs.Tables["retailvouch"].Rows[0]["sysstatus"].ToString(), "ShipConfirm", true) != 0 && string.Compare(outDs.Tables["retailvouch"].Rows[0]["sysstatus"].ToString(), "Shipped", true) != 0)
                    {
                        return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes("未发货")) + "</Error></WebSeriveResult>";
                    }
                }
            }
        }
        if (!string.IsNullOrEmpty(drpECOrderID))
        {
            string queryXml = CreateBackQueryXml(inXml);
            string error = "";
            string strTable = "";
            // The third argument receives the plain error text, which is what gets logged as
            // strTable.
            string result = GetResultFromBackUsingIExchange(queryXml, ref error, ref strTable);
            if (!string.IsNullOrEmpty(error))
            {
                if (BackSystemHelper.DataLogger != null)
                {
                    BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.RM2MD, UFIDA.Retail.BackendSystem.LogStatus.MD, "在线查询电商订单返回错误", strTable);
                }

                return error;
            }
            XmlDocument xmldoc = new XmlDocument();
            xmldoc.XmlResolver = null;
            xmldoc.LoadXml(result);
            // Only the first Row/ftinState node is examined: Value 1 or 2 passes, any other value
            // fails, and a response without that node passes.
            XmlNode node = xmldoc.SelectSingleNode("//Row/ftinState");
            XmlAttribute attr = null;
            if (node != null)
            {
                attr = node.Attributes["Value"];
                if (attr.Value == "2" || attr.Value == "1")
                {
                    xmldoc = null;
                }
                else
                {
                    xmldoc = null;
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes("未发货")) + "</Error></WebSeriveResult>";
                }
            }
        }

        return "";
    }

    /// <summary>
    /// Builds the GetECOrderHead request for fintType 0, filtering fchrECOrderReceiptID by
    /// drpECOrderID and targeting the AccountID organization; any other fintType, including 3,
    /// yields an empty string.
    /// </summary>
    public string CreateBackQueryXml(string inXml)
    {
        string OperationType = GetQueryFieldValue(inXml, "fintType");
        string accountid = XmlHelper.GetQueryFieldValue(inXml, "AccountID");
        string startdate = XmlHelper.GetQueryFieldValue(inXml, "startdate");
        string enddate = XmlHelper.GetQueryFieldValue(inXml, "enddate");
        string cusperson = XmlHelper.GetQueryFieldValue(inXml, "cusperson");
        string mobileno = XmlHelper.GetQueryFieldValue(inXml, "mobileno");
        string tradecode = XmlHelper.GetQueryFieldValue(inXml, "tradecode");
        string memberno = XmlHelper.GetQueryFieldValue(inXml, "memberno");
        string items = XmlHelper.GetQueryFieldValue(inXml, "items");
        string ecOrderID = XmlHelper.GetQueryFieldValue(inXml, "ecOrderID");
        string warehouseId = XmlHelper.GetQueryFieldValue(inXml, "WarehouseId");
        string storecode = XmlHelper.GetQueryFieldValue(inXml, "StoreCode");
        string pickupCode = XmlHelper.GetQueryFieldValue(inXml, "pickupcode");
        string drpECOrderID = XmlHelper.GetQueryFieldValue(inXml, "drpECOrderID");

        string sql = string.Empty;
        string orgCode = string.Empty;
        if (!string.IsNullOrEmpty(warehouseId))
        {
            sql = string.Format("SELECT fchrWhCode FROM warehouse WHERE fchrWareHouseID='{0}'", EscapeSql(warehouseId));
            DatabaseUtility.ExecuteScalar(sql);
        }
        //根据账套获取组织编号
        sql = string.Format("SELECT fchrOrgCode FROM Organization WITH(NOLOCK) WHERE fchrAccountID='{0}'", EscapeSql(accountid));
        DatabaseUtility.ExecuteScalar(sql);
        StringBuilder xml = new StringBuilder();
        if (OperationType == "0")
        {

            // Username and Password are sent empty; both IDs are attribute-escaped, so an
            // apostrophe in them stays inside its quotes.
            xml.AppendFormat("<DRPServices><Service><Settings><Username Value=''/><Password Value=''/></Settings><RefData><Data FunctionNO='GetECOrderHead'  BaseDataTargetOrgID='{0}'><Row Filter='fchrECOrderReceiptID' Value='{1}'/></Data></RefData></Service></DRPServices>", EscapeXmlAttribute(accountid), EscapeXmlAttribute(drpECOrderID));
            return xml.ToString();
        }
        else
        {
            return xml.ToString();
        }
    }

    /// <summary>
    /// Builds the C99 InOutVouch update from the MyFilter fields and logs it when a DataLogger is
    /// set.
    /// </summary>
    public string CreateBackUpdateXml(string inXml)
    {

        string accountid = XmlHelper.GetQueryFieldValue(inXml, "AccountID");
        string storetype = XmlHelper.GetQueryFieldValue(inXml, "StoreType");
        string fchrDRPECOrderID = XmlHelper.GetQueryFieldValue(inXml, "fchrDRPECOrderID");
        string OperationType = GetQueryFieldValue(inXml, "fintType");
        string fchrLogisticsID = GetQueryFieldValue(inXml, "fchrLogisticsID");
        string fchrExpressCode = GetQueryFieldValue(inXml, "fchrExpressCode");
        string strXml = string.Empty;
        string strTemplateXml = "<Data><InOutVouch fchrVouchType='C99' fchrAccountID='{0}' fchrStoreType='{2}'>\r\n                                        <ID UpdateType='{3}' fchrInOutVouchID='{1}' DownloadName=''  fchrLogisticsID='{4}' fchrExpressCode='{5}'/>\r\n                                    </InOutVouch></Data>";
        // UpdateType is 7 only for franchise shipping (StoreType 加盟店 with fintType 1); termination
        // and other stores get 5. Template slots are account {0}, order {1}, store type {2},
        // update type {3}, logistics {4}, express code {5}.
        strXml = string.Format(strTemplateXml, EscapeXmlAttribute(accountid), EscapeXmlAttribute(fchrDRPECOrderID), EscapeXmlAttribute(storetype), storetype == "加盟店" && OperationType == "1" ? "7" : "5", EscapeXmlAttribute(fchrLogisticsID), EscapeXmlAttribute(fchrExpressCode));


        if (BackSystemHelper.DataLogger != null)
        {
            BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.RM2MD, UFIDA.Retail.BackendSystem.LogStatus.RM, "在线终止电商订单的查询数据", strXml);
        }
        return strXml;
    }

    /// <summary>
    /// Transforms a back-end result with SCM2RM_ECOrder.xslt into local XML and returns the
    /// document's InnerXml. Stylesheet parameters come from one store row found by ExchangeID; the
    /// extension object is initialized with the back connection string and released in finally even
    /// when the transform fails. Any failure is logged and rethrown wrapped with the parse-error
    /// prefix.
    /// </summary>
    public string ParseResultXml(string strInXml, string queryXml, ref string error, ref string errorText)
    {
        Hashtable ht = new Hashtable();
        XmlDocument xmlDoc;
        ServerConfig serverConfig = UFIDA.Retail.DataExchange.ServerConfig.GetConfigObject();
        string strPath = Path.Combine(serverConfig.InstallDir, "bin\\U8SCM\\SCM2RM_ECOrder.xslt");
        string accountID = XmlHelper.GetQueryFieldValue(queryXml, "AccountID");
        string storeID = XmlHelper.GetQueryFieldValue(queryXml, "ExchangeID");
        string drpStoreID = XmlHelper.GetQueryFieldValue(queryXml, "fchrStoreDefineID");
        XslExtObjectForSCM objXslExt = new XslExtObjectForSCM();
        string strXmlDataSet = null;
        try
        {
            //构造Xslt参数集合
            string commandText = String.Format("IF EXISTS(SELECT 1 FROM Organization" +
                " WITH(NOLOCK) WHERE fchrOrgID='{0}') SELECT fchrOrgID AS AccountID,fchrOrgCode AS EAICode FROM Organization" +
                " WITH(NOLOCK) WHERE fchrOrgID='{0}' ELSE " +
                " SELECT * FROM vw_RM_StoreInfo " +
                " WITH(NOLOCK) WHERE ExchangeID='{0}'", EscapeSql(storeID));
            var dtInfo = SqlAccess.ExecuteDataTable(DatabaseUtility.GetBackConnectionString(), commandText);
            // Unless exactly one row came back, AccountID is preset to empty; since existing keys
            // are never overwritten, that empty value beats the column from the first row.
            // Example: two matching rows give AccountID empty and the other columns from row 0.
            if (dtInfo.Rows.Count != 1)
            {
                if (!ht.Contains("AccountID"))
                {
                    ht.Add("AccountID", "");
                }
            }

            foreach (DataColumn col in dtInfo.Columns)
            {
                string colName = col.ColumnName;
                if (!ht.Contains(colName))
                {
                    ht.Add(colName, dtInfo.Rows[0][col]);
                }
            }

            XsltArgumentList xslPara = null;
            MemoryStream streamXML = null;
            XslCompiledTransform xslt = null;

            if (ht != null)
            {
                xslPara = new XsltArgumentList();

                foreach (object key in ht.Keys)
                {
                    // Each parameter is passed as a string in the empty namespace, so DBNull
                    // values reach the stylesheet as empty strings.
                    xslPara.AddParam(key.ToString(), "", ht[key].ToString());
                }
            }

            objXslExt.Init(DatabaseUtility.GetBackConnectionString());
            if (objXslExt != null)
            {
                // The stylesheet reaches the extension object through the namespace
                // urn:selsaro_retail_2_u8scm.
                xslPara.AddExtensionObject("urn:selsaro_retail_2_u8scm", objXslExt);
            }
            //转换格式

            try
            {
                // Lookup and load happen under the same lock, so two requests cannot both load a
                // stylesheet the cache lacks.
                lock (htXsltStyle.SyncRoot)
                {
                    if (htXsltStyle.ContainsKey(strPath))
                    {
                        xslt = htXsltStyle[strPath] as XslCompiledTransform;
                    }
                    else
                    {
                        xslt = new XslCompiledTransform();
                        // These settings enable the XSLT document() function and embedded script
                        // in the stylesheet.
                        XsltSettings settings = new XsltSettings(true, true);
                        xslt.Load(strPath, settings, null);
                        htXsltStyle.Add(strPath, xslt);
                    }
                }

                streamXML = new MemoryStream();
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(strInXml);
                if (BackSystemHelper.DataLogger != null)
                {
                    BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.RM2MD, UFIDA.Retail.BackendSystem.LogStatus.AS2RM, "在线查询电商订单转换前的数据", strInXml);
                }
                xslt.Transform(doc, xslPara, streamXML);
                doc = null;
                // The stream is rewound so the result can be read back from its start.
                streamXML.Seek(0, SeekOrigin.Begin);
            }
            catch (Exception ex)
            {
                throw ex;
            }

            xmlDoc = new XmlDocument();
            xmlDoc.Load(streamXML);
            streamXML.Close();
            strXmlDataSet = xmlDoc.InnerXml;
            if (BackSystemHelper.DataLogger != null)
            {
                BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.RM2MD, UFIDA.Retail.BackendSystem.LogStatus.RM2AS, "在线查询电商订单转换后的数据", strXmlDataSet);
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine("解析后台返回数据错误:" + ex.Message);
            throw new Exception("解析后台返回数据错误:" + ex.Message, ex);
        }
        finally
        {
            objXslExt.Release();
        }

        return strXmlDataSet;
    }

    /// <summary>
    /// 与分销交互时，xml文件做转换
    /// </summary>
    private string TransForDRP(DataSet ds, string queryXml, ref string error, ref string errorText)
    {
        // Same pipeline as ParseResultXml, but the input is the shipping DataSet serialized with
        // GetXml, the stylesheet is RM2SCM_ECOrder.xslt, and the result is the outer XML of the
        // root Data element; failures are rethrown wrapped but not written to Logger here.
        Hashtable ht = new Hashtable();
        XmlDocument xmlDoc;
        ServerConfig serverConfig = UFIDA.Retail.DataExchange.ServerConfig.GetConfigObject();
        string strPath = Path.Combine(serverConfig.InstallDir, "bin\\U8DRP\\RM2SCM_ECOrder.xslt");
        string accountID = XmlHelper.GetQueryFieldValue(queryXml, "AccountID");
        string storeID = XmlHelper.GetQueryFieldValue(queryXml, "ExchangeID");
        string drpStoreID = XmlHelper.GetQueryFieldValue(queryXml, "fchrStoreDefineID");
        string strInXml = string.Empty;

        XslExtObjectForSCM objXslExt = new XslExtObjectForSCM();

        string strXmlDataSet = null;
        try
        {
            //构造Xslt参数集合
            string commandText = String.Format("IF EXISTS(SELECT 1 FROM Organization" +
                " WITH(NOLOCK) WHERE fchrOrgID='{0}') SELECT fchrOrgID AS AccountID,fchrOrgCode AS EAICode FROM Organization" +
                " WITH(NOLOCK) WHERE fchrOrgID='{0}' ELSE " +
                " SELECT * FROM vw_RM_StoreInfo " +
                " WITH(NOLOCK) WHERE ExchangeID='{0}'", EscapeSql(storeID));
            var dtInfo = SqlAccess.ExecuteDataTable(DatabaseUtility.GetBackConnectionString(), commandText);
            if (dtInfo.Rows.Count != 1)
            {
                if (!ht.Contains("AccountID"))
                {
                    ht.Add("AccountID", "");
                }
            }

            foreach (DataColumn col in dtInfo.Columns)
            {
                string colName = col.ColumnName;
                if (!ht.Contains(colName))
                {
                    ht.Add(colName, dtInfo.Rows[0][col]);
                }
            }

            XsltArgumentList xslPara = null;
            MemoryStream streamXML = null;
            XslCompiledTransform xslt = null;

            if (ht != null)
            {
                xslPara = new XsltArgumentList();

                foreach (object key in ht.Keys)
                {
                    xslPara.AddParam(key.ToString(), "", ht[key].ToString());
                }
            }
            objXslExt.Init(DatabaseUtility.GetBackConnectionString());
            if (objXslExt != null)
            {
                xslPara.AddExtensionObject("urn:selsaro_retail_2_u8scm", objXslExt);
            }
            //转换格式

            try
            {
                lock (htXsltStyle.SyncRoot)
                {
                    if (htXsltStyle.ContainsKey(strPath))
                    {
                        xslt = htXsltStyle[strPath] as XslCompiledTransform;
                    }
                    else
                    {
                        xslt = new XslCompiledTransform();
                        XsltSettings settings = new XsltSettings(true, true);
                        xslt.Load(strPath, settings, null);
                        htXsltStyle.Add(strPath, xslt);
                    }
                }

                strInXml = ds.GetXml();
                streamXML = new MemoryStream();
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(strInXml);
                if (BackSystemHelper.DataLogger != null)
                {
                    BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.RM2MD, UFIDA.Retail.BackendSystem.LogStatus.AS2RM, "在线调用电商订单发货的数据", strInXml);
                }

                xslt.Transform(doc, xslPara, streamXML);
                doc = null;
                streamXML.Seek(0, SeekOrigin.Begin);
            }
            catch (Exception ex)
            {
                throw ex;
            }

            xmlDoc = new XmlDocument();
            xmlDoc.Load(streamXML);
            streamXML.Close();
            // SelectSingleNode on the document matches only a root element named Data; any other
            // root makes this null, and the resulting exception is wrapped below.
            strXmlDataSet = xmlDoc.SelectSingleNode("Data").OuterXml;
            if (BackSystemHelper.DataLogger != null)
            {
                BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.RM2MD, UFIDA.Retail.BackendSystem.LogStatus.RM2AS, "在线调用电商订单发货的数据", strXmlDataSet);
            }
        }
        catch (Exception ex)
        {

            throw new Exception("解析后台返回数据错误:" + ex.Message, ex);
        }
        finally
        {
            objXslExt.Release();
        }

        return strXmlDataSet;
    }


    public string GetServiceIP()
    {
        string sql = "select value from connparam where id='9B06A7F7-E663-4E49-B74E-3D9A27B690FC' and name='ServerName'";
        return DatabaseUtility.ExecuteScalar(sql, false);
    }

    /// <summary>
    /// POSTs the string as UTF-8 text/xml with a ten-minute timeout (10*60*1000 = 600000 ms) and
    /// returns the body; strError is cleared first, then set when the body is empty or any
    /// exception occurs.
    /// </summary>
    protected string PostToServer(string serviceUrl, string inXml, ref string strError)
    {
        string strResult = string.Empty;
        strError = string.Empty;
        Stream streamResponse = null;
        try
        {
            HttpWebRequest http = (HttpWebRequest)WebRequest.Create(serviceUrl);
            http.Method = "POST";
            http.ContentType = "text/xml";
            http.Timeout = 10 * 60 * 1000;

            Stream streamRequest = http.GetRequestStream();
            byte[] formDataBytes = Encoding.UTF8.GetBytes(inXml);
            streamRequest.Write(formDataBytes, 0, formDataBytes.Length);
            streamRequest.Close();

            streamResponse = http.GetResponse().GetResponseStream();
            StreamReader reader = new StreamReader(streamResponse);
            strResult = reader.ReadToEnd();
            // Only an empty body counts as an error here; an HTTP error status surfaces earlier as
            // a WebException from GetResponse.
            if (string.IsNullOrEmpty(strResult))
            {
                strError = "服务器返回空信息";
            }
            streamResponse.Close();
            reader.Close();
        }
        catch (Exception ex)
        {
            if (ex is WebException)
            {
                // Network failures get a fixed prefix ending in a bell character before the
                // message.
                strError = "网络错误消息头\a" + ex.Message;
            }
            else
            {
                strError = ex.Message;
            }
        }
        finally
        {
            if (streamResponse != null)
            {
                streamResponse.Close();
            }
        }
        return strResult;
    }
    /// <summary>
    /// Sends queryXml to the IExchange service's TemplateGetXML and returns its XML. On failure
    /// error holds the envelope and errorText the text; a missing host also returns the envelope,
    /// an offline host returns null, and a throwing call returns an empty string.
    /// </summary>
    public string GetResultFromBackUsingIExchange(string queryXml, ref string error, ref string errorText)
    {
        string result = string.Empty;

        string ip = GetServiceIP();

        if (string.IsNullOrEmpty(ip))
        {
            // Localized text is looked up by key for the current languageType; an empty lookup
            // falls back to the built-in Chinese message.
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_030");
            if (string.IsNullOrEmpty(errorText))
            {
                errorText = "无法取得后台系统服务器地址，请检查配置！";
            }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return error;
        }

        //后台系统是否在线
        if (!BackSystemHelper.IsBackSystemOnLine(ip))
        {
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_031");
            if (string.IsNullOrEmpty(errorText))
            {
                errorText = "系统无法正常访问后台系统服务器，请确保网络连接正常！";
            }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }
        DrpStocksWebservices.IECHService objWS = new DrpStocksWebservices.IECHService();

        objWS.Timeout = 1000 * 60 * 10;

        string serviceWSDL = string.Format("{0}/DRPWebService/U8DRP_IExchange.asmx", ip);

        if (!serviceWSDL.StartsWith("http://"))
        {
            serviceWSDL = "http://" + serviceWSDL;
        }

        objWS.Url = serviceWSDL;
        try
        {
            result = objWS.TemplateGetXML(queryXml);
        }
        catch (Exception e)
        {
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_032");
            if (string.IsNullOrEmpty(errorText))
            {
                errorText = "从分销查询电商订单失败：" + e.Message;
            }
            else
            {
                // The service exception message is appended to the localized text.
                errorText += e.Message;
            }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
        }

        return result;
    }
    /// <summary>
    /// Writes queryXml through the Syncho service's WriteDataEntry and returns its result string. A
    /// missing host returns the envelope and an offline host returns null, with messages chosen as
    /// in GetResultFromBackUsingIExchange.
    /// </summary>
    public string GetResultFromBack(string queryXml, ref string error, ref string errorText)
    {
        string ip = GetServiceIP();
        if (string.IsNullOrEmpty(ip))
        {
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_030");
            if (string.IsNullOrEmpty(errorText))
            {
                errorText = "无法取得后台系统服务器地址，请检查配置！";
            }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return error;
        }

        //后台系统是否在线
        if (!BackSystemHelper.IsBackSystemOnLine(ip))
        {
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_031");
            if (string.IsNullOrEmpty(errorText))
            {
                errorText = "系统无法正常访问后台系统服务器，请确保网络连接正常！";
            }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }
        string serviceWSDL = string.Format("{0}/DRPWebService/U8DRP_Syncho.asmx", ip);
        if (!serviceWSDL.StartsWith("http://"))
        {
            serviceWSDL = "http://" + serviceWSDL;
        }
        U8DRP_SynchoWS objWS = new U8DRP_SynchoWS(serviceWSDL);
        objWS.Timeout = 10 * 60 * 1000;
        string outXML = string.Empty;
        string resultdataset = objWS.WriteDataEntry(queryXml, ref outXML, ref error);

        // When the service reports no error, a non-blank return value is still treated as failure
        // and error is set to an envelope; a blank one, such as two spaces trimmed to nothing,
        // leaves error empty.
        if (string.IsNullOrEmpty(error))
        {
            errorText = error;
            error = resultdataset.Trim();
            if (!string.IsNullOrEmpty(error))
            {
                error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            }
        }
        else
        {
            // A service-reported error is appended to the localized prefix and wrapped.
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_033");
            if (string.IsNullOrEmpty(errorText))
            {
                errorText = "从分销返回失败：" + error;
            }
            else
            {
                errorText += error;
            }

            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
        }

        return resultdataset;
    }

    /// <summary>
    /// Posts queryXml to the host's U8eai/import.asp over plain HTTP and returns the raw response,
    /// or null on a missing host, offline host or transport error. Messages here are not localized;
    /// a reply that arrives goes to EAIHelper.CheckResultFromUE, which may set error and errorcode,
    /// and is returned either way.
    /// </summary>
    public string GetResultFromBackUE(string queryXml, ref string error, ref string errorcode, ref string errorText)
    {
        string ip = GetServiceIP();
        if (string.IsNullOrEmpty(ip))
        {
            errorText = "无法取得后台系统服务器地址，请检查配置！";
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }

        //后台系统是否在线
        if (!BackSystemHelper.IsBackSystemOnLine(ip))
        {
            errorText = "系统无法正常访问后台系统服务器，请确保网络连接正常！";
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }

        string serviceUrl = string.Format("{0}/U8eai/import.asp", ip);
        if (!serviceUrl.StartsWith("http://"))
        {
            serviceUrl = "http://" + serviceUrl;
        }
        Tracer.WriteLine("U8服务地址" + serviceUrl);

        Tracer.WriteLine(queryXml);
        string resultdataset = PostToServer(serviceUrl, queryXml, ref error);

        if (!string.IsNullOrEmpty(error))
        {
            errorText = error;
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }
        EAIHelper.CheckResultFromUE(resultdataset, ref error, ref errorcode, languageType);
        Tracer.WriteLine(resultdataset);
        return resultdataset;
    }

    /// <summary>
    /// Returns the Value attribute of the first MyFilter element whose Field attribute equals
    /// filedName exactly, case included, or null when none matches; the XML is reparsed on every
    /// call with external resolution turned off.
    /// </summary>
    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.XmlResolver = null;
        xmlDoc.LoadXml(queryXml);
        XmlNodeList fileds = xmlDoc.GetElementsByTagName("MyFilter");

        foreach (XmlNode filed in fileds)
        {
            if (filed.Attributes["Field"].Value == filedName)
            {
                return filed.Attributes["Value"].Value;
            }
        }
        return null;
    }

}
