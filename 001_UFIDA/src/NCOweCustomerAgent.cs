/*
 * Sends retail sales and payment data from the store side to a back-office system, and queries
 * that system, using XML messages. UpdateRelations decodes a Base64 DataSet and adds account,
 * store and status columns. It then either writes the data through a SQL transaction when BackType
 * is "2", or, when BackType is "1", turns it into ufinterface messages with a cached XSLT in
 * TransForNC, which GetResultFromBack posts one at a time and CheckSucceeded checks. QueryStatus,
 * CreateBackQueryXml and ParseResultXml handle status and customer queries, and every server call
 * takes its address from GetServiceIP. Failures come back as an Error element that holds
 * Base64-encoded UTF-8 text, and message lookups use the shared languageType field, which the
 * query methods overwrite from each request.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Net;
using System.Security;
using System.Text;
using System.Xml;
using System.Xml.Xsl;
using MSXML2;
using UFIDA.Retail.Utility;
using U8RM_LanguageLib;
using System.IO;
using UFIDA.Retail.BackendSystem;

/// <summary>
/// Instance state (languageType, isUpdate) is shared between calls, so one instance serving
/// overlapping requests would mix their language and update settings.
/// </summary>
public class NCOweCustomerAgent : IOweCustomerAgent
{

    /// <summary>
    /// Only read in PostToServer, where it decides whether a WebException gets the localized
    /// network-error prefix.
    /// </summary>
    bool isUpdate = false;

    //所要显示的语言种类
    string languageType = "zh-CN";
    /// <summary>
    /// Looks up localized text by language and resource key; every use falls back to a built-in
    /// Chinese string when the lookup returns null or empty.
    /// </summary>
    GetMessage getms = new GetMessage();
    /// <summary>
    /// 是否是更新
    /// </summary>
    public bool IsUpdate
    {
        get { return isUpdate; }
        set { isUpdate = value; }
    }

    /// <summary>
    /// 根据查询xml创建发送到总部检验网已销售单的xml
    /// </summary>
    /// <param name="queryXml">客户查询xml</param>
    /// <returns>后台需要的检验xml</returns>
    private string QueryStatusXml(string queryXml)
    {
        // KeyID becomes the BizDataKey in the trace query, and AccountID selects the organization
        // whose code is sent as the sender.
        string keyID = XmlHelper.GetQueryFieldValue(queryXml, "KeyID");
        string accountID = XmlHelper.GetQueryFieldValue(queryXml, "AccountID");
        // Overwrites the shared language, so later messages from this instance use this request's
        // language.
        languageType = XmlHelper.GetQueryFieldValue(queryXml, "Language");
        // The account ID is quote-doubled before it is placed in the literal, because the SQL is
        // built by string formatting.
        string sql = string.Format("SELECT fchrOrgCode FROM Organization WHERE fchrAccountID='{0}'", EscapeSql(accountID));
        string sender = DatabaseUtility.ExecuteScalar(sql);

        StringBuilder strXmlInput = new StringBuilder();
        // The envelope asks the receiver to run an SQL statement; the sender attribute is
        // XML-escaped because it goes into an attribute value.
        strXmlInput.AppendFormat("<?xml version='1.0' encoding='gb2312'?><ufinterface sender='{0}' receiver='u8' roottag='SQLEXE'  proc='Stock' source='RM' codeexchanged='n'>", SecurityElement.Escape(sender));
        // KeyID is SQL-escaped first and XML-escaped second, because the receiver decodes the XML
        // attribute before it runs the SQL; the &quot; entities become the double quotes in the
        // LIKE pattern once the attribute is parsed.
        strXmlInput.AppendFormat("<sql value=\" SELECT EventResult FROM EAI_TRACE WITH(NOLOCK) WHERE BizDataKey='{0}' AND EventResult LIKE '%succeed=&quot;0&quot;%' \"/></ufinterface>", SecurityElement.Escape(EscapeSql(keyID)));
        return strXmlInput.ToString();
    }
    /// <summary>
    /// 查询总部检验网上传状态
    /// </summary>
    /// <param name="queryXml"></param>
    /// <param name="message"></param>
    /// <returns></returns>
    public int QueryStatus(string queryXml, ref string message)
    {
        // Set here as well, because the message lookups below run before QueryStatusXml gets its
        // own copy of the language.
        languageType = XmlHelper.GetQueryFieldValue(queryXml, "Language");
        string ip = GetServiceIP();
        // Returns -99 for both a missing server address and an offline server, so callers can tell
        // setup or connection failures (-99) from a negative answer (1).
        if (string.IsNullOrEmpty(ip))
        {
            message = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_030");
            if (string.IsNullOrEmpty(message))
            { message = "无法取得后台系统服务器地址，请检查配置！"; }

            return -99;
        }

        if (!BackSystemHelper.IsBackSystemOnLine(ip))
        {
            message = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_031");
            if (string.IsNullOrEmpty(message))
            { message = "系统无法正常访问后台系统服务器，请确保网络连接正常！"; }
            return -99;
        }

        string strUrl = string.Format("{0}/U8eai/import.asp", ip);
        if (!strUrl.StartsWith("http://"))
        {
            strUrl = "http://" + strUrl;
        }

        // PostToServer clears message first and fills it only on failure, so an empty message here
        // means the reply text can be parsed.
        string retXml = PostToServer(strUrl, QueryStatusXml(queryXml), ref message);
        if (string.IsNullOrEmpty(message))
        {
            XmlDocument doc = new XmlDocument();
            // Clearing the resolver stops the document from loading external entities or DTDs
            // named in the server reply.
            doc.XmlResolver = null;
            doc.LoadXml(retXml);
            // The reply counts as a hit (0) only when a NewDataSet element exists and has
            // children, meaning the trace query returned at least one row; an error, an empty data
            // set or a missing element all give 1.
            XmlNode dataNode = doc.DocumentElement.SelectSingleNode("//NewDataSet");
            if (dataNode != null && dataNode.ChildNodes.Count > 0)
            {
                return 0;
            }
        }
        return 1;
    }
    /// <summary>
    /// 获取顾客信用信息
    /// </summary>
    /// <param name="inXml"></param>
    /// <returns></returns>
    public string GetCreditValue(string inXml)
    {

        // Always returns an empty string, whatever input is passed.
        string retXml = "";
        return retXml;
    }


    /// <summary>
    /// 上传已销售信息
    /// </summary>
    /// <param name="inXml">包含零售报单,付款单信息</param>
    /// <returns></returns>
    public string UpdateRelations(string inXml)
    {
        // Filled by DownLoadDatas or GetResultFromBack only when something fails; a non-empty
        // value ends the method and becomes its result.
        string strOut = "";//销售报单的判断信息
        string errorStr = "";//导出时的错误信息
        string eaiid = "";//后台生成的eaiid值
        string OperationType = XmlHelper.GetQueryFieldValue(inXml, "OperationType");
        string AccountID = XmlHelper.GetQueryFieldValue(inXml, "AccountID");
        string ExchangeID = XmlHelper.GetQueryFieldValue(inXml, "ExchangeID");
        string fchrStoreDefineID = XmlHelper.GetQueryFieldValue(inXml, "fchrStoreDefineID");
        string dataset = XmlHelper.GetQueryFieldValue(inXml, "dataset");
        string BackType = XmlHelper.GetQueryFieldValue(inXml, "BackType");
        // The dataset field must hold Base64 text of DataSet XML; otherwise FromBase64String or
        // ReadXml throws before the try block, and the exception goes to the caller instead of
        // becoming an error envelope.
        byte[] data = Convert.FromBase64String(dataset);
        MemoryStream memoryStream = new MemoryStream(data);
        DataSet ds = new DataSet();
        ds.ReadXml(memoryStream);
        memoryStream.Close();

        // Every table gets an account column. Tables whose name does not contain "detail" in any
        // letter case also get a store column. Because the columns carry default values, rows that
        // already exist take those values.
        foreach (DataTable dt in ds.Tables)
        {
            // The match is on a substring, so "RetailReportDetail" and "GatheringDetail" both take
            // this branch.
            if (dt.TableName.ToUpper().IndexOf("DETAIL") != -1)
            {
                // Only the retail report tables use lower-case column names; every other table
                // gets the mixed-case spelling.
                if (dt.TableName.ToLower() == "retailreportdetail")
                {
                    if (!dt.Columns.Contains("fchraccountid"))
                    {
                        DataColumn dcAccountID = new DataColumn("fchraccountid", typeof(string));
                        dcAccountID.DefaultValue = AccountID;
                        dt.Columns.Add(dcAccountID);
                    }
                }
                else
                {
                    if (!dt.Columns.Contains("fchrAccountID"))
                    {
                        DataColumn dcAccountID = new DataColumn("fchrAccountID", typeof(string));
                        dcAccountID.DefaultValue = AccountID;
                        dt.Columns.Add(dcAccountID);
                    }
                }
            }
            else
            {
                if (dt.TableName.ToLower() == "retailreport")
                {
                    if (!dt.Columns.Contains("fchraccountid"))
                    {
                        DataColumn dcAccountID = new DataColumn("fchraccountid", typeof(string));
                        dcAccountID.DefaultValue = AccountID;
                        dt.Columns.Add(dcAccountID);
                    }
                    if (!dt.Columns.Contains("fchrstoredefineid"))
                    {
                        DataColumn dcStoreID = new DataColumn("fchrstoredefineid", typeof(string));
                        dcStoreID.DefaultValue = fchrStoreDefineID;
                        dt.Columns.Add(dcStoreID);
                    }
                }
                else
                {
                    if (!dt.Columns.Contains("fchrAccountID"))
                    {
                        DataColumn dcAccountID = new DataColumn("fchrAccountID", typeof(string));
                        dcAccountID.DefaultValue = AccountID;
                        dt.Columns.Add(dcAccountID);
                    }
                    if (!dt.Columns.Contains("fchrStoreDefineID"))
                    {
                        DataColumn dcStoreID = new DataColumn("fchrStoreDefineID", typeof(string));
                        dcStoreID.DefaultValue = fchrStoreDefineID;
                        dt.Columns.Add(dcStoreID);
                    }
                }
                // Only the two report header tables get the status columns: ftinCDXSStatus
                // defaults to 1 and fchrError to null.
                if (dt.TableName.ToLower() == "retailreport" || dt.TableName.ToLower() == "gatheringreport")
                {
                    if (!dt.Columns.Contains("ftinCDXSStatus"))
                    {
                        DataColumn dcexpCDXS = new DataColumn("ftinCDXSStatus", typeof(int));
                        dcexpCDXS.DefaultValue = 1;
                        dt.Columns.Add(dcexpCDXS);
                    }
                    if (!dt.Columns.Contains("fchrError"))
                    {
                        DataColumn dcexpCDXS = new DataColumn("fchrError", typeof(string));
                        dcexpCDXS.DefaultValue = DBNull.Value;
                        dt.Columns.Add(dcexpCDXS);
                    }
                }

            }
        }

        using (MemoryStream outStream = new MemoryStream())
        {
            using (StreamWriter smWriter = new StreamWriter(outStream))
            {
                // The data set, with its added columns, is written to the stream and rewound so
                // that DownLoadDatas can read it from the start.
                smWriter.Write(ds.GetXml());
                smWriter.Flush();
                outStream.Seek(0, SeekOrigin.Begin);

                BackSystemHelper bsh = new BackSystemHelper();

                IDbTransaction tran = null;
                IDbConnection conn = null;
                try
                {
                    // With BackType "2", the data is written straight into the back-office
                    // database through one transaction.
                    if (BackType == "2")
                    {
                        conn = new SqlConnection(DatabaseUtility.GetBackConnectionString());
                        if (conn.State != ConnectionState.Open)
                        {
                            UFIDA.Retail.Utility.SqlAccess.Open(conn as SqlConnection);
                        }
                        // The transaction is passed to DownLoadDatas, so all of its writes commit
                        // or roll back together.
                        tran = UFIDA.Retail.Utility.SqlAccess.BeginTransaction(conn as SqlConnection);
                        //这里实现离线情况下直接SQL操作零售报单
                        bsh.DownLoadDatas(tran, AccountID, fchrStoreDefineID, outStream, ref strOut, ref eaiid, OperationType);

                        // DownLoadDatas signals failure by filling strOut, so a non-empty value
                        // rolls back everything and returns the wrapped text; an empty value
                        // commits.
                        if (!string.IsNullOrEmpty(strOut))
                        {
                            // Example: an error text "abc" is wrapped as
                            // <WebSeriveResult><Error>YWJj</Error></WebSeriveResult>.
                            strOut = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strOut)) + "</Error></WebSeriveResult>";

                            if (tran != null && tran.Connection != null)
                            {
                                tran.Rollback();
                                if (conn != null)
                                    UFIDA.Retail.Utility.SqlAccess.Close(conn as SqlConnection);
                            }

                            return strOut;
                        }
                        else
                        {
                            if ((tran != null && tran.Connection != null))
                            {
                                tran.Commit();
                                if (conn != null)
                                    UFIDA.Retail.Utility.SqlAccess.Close(conn as SqlConnection);
                            }
                        }
                    }
                    // With BackType "1", data is sent online as ufinterface messages. Any BackType
                    // other than "1" or "2" sends nothing and falls through to return null.
                    if (BackType == "1" && ds != null)
                    {
                        // OperationType "1" sends the RetailReport table, and any other value
                        // sends the PaymentWrite table; each case has its own stylesheet.
                        if (OperationType == "1")
                        {
                            if (ds.Tables.Contains("RetailReport"))
                            {
                                // TransForNC throws on any failure, and the catch below turns that
                                // into an error envelope.
                                XmlDocument doc = TransForNC(ds, "RM2SCM_RetailReport.xslt", ExchangeID);
                                if (doc != null)
                                {

                                    // The transform can produce several ufinterface elements; each
                                    // one is posted as its own request.
                                    XmlNodeList lst = doc.DocumentElement.SelectNodes("descendant::ufinterface");
                                    strOut = "";
                                    if (lst != null && lst.Count > 0)
                                    {
                                        foreach (XmlNode node in lst)
                                        {
                                            // GetResultFromBack reports failure through strOut;
                                            // the loop stops at the first failure, so messages
                                            // after a failed one are not sent.
                                            string tXml = GetResultFromBack(node.OuterXml, ref strOut, ref errorStr);
                                            if (!string.IsNullOrEmpty(strOut))
                                            {
                                                break;
                                            }
                                        }
                                    }
                                    doc = null;
                                }
                            }
                        }
                        else
                        {
                            // Column names are lower-cased before the payment transform, so that
                            // stylesheet has to refer to columns in lower case; table names are
                            // left as they are.
                            foreach (DataTable dt in ds.Tables)
                            {
                                foreach (DataColumn dc in dt.Columns)
                                {
                                    dc.ColumnName = dc.ColumnName.ToLower();
                                }
                            }


                            // strOut was reset earlier in this path, so this check passes unless
                            // something set it before this point.
                            if (string.IsNullOrEmpty(strOut) && ds.Tables.Contains("PaymentWrite"))
                            {
                                XmlDocument doc = TransForNC(ds, "RM2SCM_PaymentWrite.xslt", ExchangeID);
                                if (doc != null)
                                {
                                    XmlNodeList lst = doc.DocumentElement.SelectNodes("descendant::ufinterface");
                                    strOut = "";
                                    if (lst != null && lst.Count > 0)
                                    {
                                        foreach (XmlNode node in lst)
                                        {
                                            string tXml = GetResultFromBack(node.OuterXml, ref strOut, ref errorStr);
                                            if (!string.IsNullOrEmpty(strOut))
                                            {
                                                break;
                                            }
                                        }
                                    }
                                    doc = null;
                                }
                            }
                        }
                        // A failed online send is logged together with errorStr, the plain-text
                        // reason, while the caller receives the Base64 envelope.
                        if (!string.IsNullOrEmpty(strOut))
                        {
                            if (BackSystemHelper.DataLogger != null)
                            {
                                BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.FROMPOSTOHEADQUARTERS, LogStatus.FAILED, "在线提交失败", errorStr);
                            }
                            return strOut;
                        }

                    }
                }
                catch (Exception ex)
                {
                    // Any exception, including a transform failure, becomes an error envelope; for
                    // BackType "2" the open transaction is rolled back first.
                    strOut = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
                    if (BackType == "2")
                    {
                        if (tran != null && tran.Connection != null)
                            tran.Rollback();
                        if (conn != null)
                            UFIDA.Retail.Utility.SqlAccess.Close(conn as SqlConnection);
                    }
                    return strOut;
                }
                finally
                {
                    // Both streams are closed in finally, so they are released on every return
                    // path inside the try block.
                    smWriter.Close();
                    outStream.Close();
                }

                if (BackType == "2" && conn != null)
                {
                    UFIDA.Retail.Utility.SqlAccess.Close(conn as SqlConnection);
                }
                // null means success: the transaction was committed or every message was accepted.
                return null;
            }
        }

    }

    /// <summary>
    /// 根据客户查询xml创建发送到总部客户查询的xml
    /// </summary>
    /// <param name="inXml">客户查询xml</param> 
    /// <returns>后台需要的查询xml</returns>
    public string CreateBackQueryXml(string inXml)
    {
        // Customer and department codes go into the credit query unchanged, apart from XML
        // escaping.
        string AccountID = XmlHelper.GetQueryFieldValue(inXml, "AccountID");
        string cuskey = XmlHelper.GetQueryFieldValue(inXml, "CustomerCode");
        string deparkey = XmlHelper.GetQueryFieldValue(inXml, "DepartmentCode");
        // The organization code for the account becomes the sender attribute, just as in
        // QueryStatusXml.
        string sql = string.Format("SELECT fchrOrgCode FROM Organization WHERE fchrAccountID='{0}'", EscapeSql(AccountID));
        string sender = DatabaseUtility.ExecuteScalar(sql);
        //zongbu
        StringBuilder strXmlInput = new StringBuilder();
        // Builds a salecredit query for one customer and department pair; all three values are
        // escaped because they go into attribute values.
        strXmlInput.AppendFormat(@"<?xml version='1.0' encoding='utf-8'?>
                                <ufinterface roottag='salecredit' source='RM' billtype='' docid='' receiver='' proc='query' codeexchanged='' exportneedexch='' version='2.0' family='销售管理' sender='{0}' >
	                                <credit>
		                                <field cCusCode='{1}' cDepCode='{2}' />
	                                </credit>
                                </ufinterface>", SecurityElement.Escape(sender), SecurityElement.Escape(cuskey), SecurityElement.Escape(deparkey));

        return strXmlInput.ToString();
    }
    /// <summary>
    /// 获取后台服务器地址
    /// </summary>
    /// <returns></returns>
    public string GetServiceIP()
    {
        // The back-office address is stored as the ServerName row under a fixed connparam id; the
        // account name used in TransForNC sits under the same id.
        string sql = "select value from connparam with(nolock) where id='9D043D9A-988E-4090-8A1A-BC8A23A299EF' and name='ServerName'";
        return DatabaseUtility.ExecuteScalar(sql, false);
    }

    /// <summary>
    /// Http POST请求后台
    /// </summary>
    /// <param name="serviceUrl"></param>
    /// <param name="inXml"></param>
    /// <param name="strError"></param>
    /// <returns></returns>
    protected string PostToServer(string serviceUrl, string inXml, ref string strError)
    {
        // Returns the response text, or an empty string on failure; strError is cleared first, so
        // callers read an empty strError as success.
        String strResult = String.Empty;
        strError = String.Empty;
        Stream responseStream = null;
        try
        {
            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(serviceUrl);
            req.Method = "POST";
            // The body is sent as UTF-8 bytes with a text/xml content type.
            req.ContentType = "text/xml";
            req.Timeout = 600000; // 创建web请求的为10分钟
            Stream reqStream = req.GetRequestStream();
            byte[] reqData = Encoding.UTF8.GetBytes(inXml);
            reqStream.Write(reqData, 0, reqData.Length);
            reqStream.Close();

            responseStream = req.GetResponse().GetResponseStream();
            StreamReader resReader = new StreamReader(responseStream);
            strResult = resReader.ReadToEnd();
            // A reply that arrives but is empty is still treated as a failure and gets the
            // localized empty-reply message.
            if (String.IsNullOrEmpty(strResult))
            {
                strError = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_036");
                if (string.IsNullOrEmpty(strError))
                { strError = "服务器返回空信息"; }
            }

            responseStream.Close();
            resReader.Close();
        }
        catch (Exception ex)
        {
            // Only network errors while isUpdate is set get the localized prefix in front of the
            // exception text; all other exceptions report their message alone.
            if (ex is System.Net.WebException && isUpdate == true)
            {
                strError = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_034");
                if (string.IsNullOrEmpty(strError))
                { strError = "网络错误消息头\u0007" + ex.Message; }

                strError = strError + ex.Message;
            }
            else
            {
                strError = ex.Message;
            }
        }
        finally
        {
            if (responseStream != null)
            {
                responseStream.Close();
            }
        }
        return strResult;
    }


    /// <summary>
    /// 根据传入的客户查询xml获取返回值
    /// 如果正常则返回数据，如果不正常则返回错误信息，由web端包装错误信息返回给前台
    /// </summary>
    /// <param name="queryXml">根据CreateBackQueryXml所创建的后台查询xml</param>
    /// <param name="error"></param>
    /// <param name="errorText"></param>
    /// <returns></returns>
    public string GetResultFromBack(string queryXml, ref string error, ref string errorText)
    {
        string dataXML = string.Empty;
        // errorText holds the plain reason, and error holds the same reason wrapped as Base64
        // inside the envelope.
        errorText = string.Empty;
        string ip = GetServiceIP();
        if (string.IsNullOrEmpty(ip))
        {
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_030");
            if (string.IsNullOrEmpty(errorText))
            { errorText = "无法取得后台系统服务器地址，请检查配置！"; }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }

        // The online check runs before the XML request, so an offline server is reported with a
        // localized message instead of a timeout.
        if (!BackSystemHelper.IsBackSystemOnLine(ip))
        {
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_031");
            if (string.IsNullOrEmpty(errorText))
            { errorText = "系统无法正常访问后台系统服务器，请确保网络连接正常！"; }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }

        string strUrl = ip;
        if (!strUrl.StartsWith("http://"))
        {
            strUrl = string.Format("http://{0}/service/XChangeServlet", ip);
        }
        else
        {
            strUrl = string.Format("{0}/service/XChangeServlet", ip);
        }

        ServerXMLHTTP http = new ServerXMLHTTPClass();
        try
        {
            // The four ServerXMLHTTP timeouts are resolve, connect, send and receive, in
            // milliseconds: 10 s, 10 s, 60 s and 180 s.
            http.setTimeouts(10000, 10000, 60000, 180000);
            // The false argument makes the call synchronous, so responseText can be read as soon
            // as send returns.
            http.open("POST", strUrl, false);
            http.setRequestHeader("Content-Type", "text/xml");
            http.send(queryXml);
            dataXML = http.responseText;
        }
        catch (Exception ex)
        {
            Tracer.WriteLine(ex.ToString());
            errorText = ex.Message;

            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
        }
        finally
        {
            http = null;
        }

        // error comes in by reference and is only set inside this method on an exception, so
        // callers should pass it empty, or a leftover value will be returned as a failure.
        if (!string.IsNullOrEmpty(error))
        //如果解析时已经发生异常，则直接返回
        {
            return error;
        }

        // If the server answers but does not report success, the reason from CheckSucceeded is
        // wrapped and returned.
        if (!CheckSucceeded(dataXML, ref errorText))
        //如果校验支付请求成功性不成功时，则直接返回
        {
            if (!string.IsNullOrEmpty(errorText))
            { error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>"; }
            return error;
        }

        return null;
    }

    #region 内部方法

    /// <summary>
    /// 转义SQL字符串中的单引号
    /// </summary>
    /// <param name="value"></param>
    /// <returns></returns>
    private static string EscapeSql(string value)
    {
        // Doubles single quotes so that a value can go inside an SQL string literal: "O'Neil"
        // becomes "O''Neil". Null passes through unchanged.
        return value == null ? null : value.Replace("'", "''");
    }

    /// <summary>
    /// 检查请求是否成功
    /// </summary>
    /// <param name="dataXML"></param>
    /// <param name="errorText"></param>
    /// <returns></returns>
    private bool CheckSucceeded(string dataXML, ref string errorText)
    {
        // Returns true only when sendresult/resultcode under the root element reads exactly "1";
        // every other outcome leaves a reason in errorText.
        bool b = false;
        errorText = string.Empty;
        // An empty reply is reported as a failure, with a message saying the server may be
        // unreachable.
        if (dataXML == null || dataXML.Length <= 0)
        {
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_037");
            if (string.IsNullOrEmpty(errorText))
            { errorText = "空数据：可能是无法访问到NC服务器或者NC服务器故障"; }
            return b;
        }
        XmlDocument doc = new XmlDocument();
        doc.XmlResolver = null;

        try
        {
            doc.LoadXml(dataXML);
            // The path is relative to the root element, so the reply has to have a sendresult
            // child directly under its root.
            XmlNode codeNode = doc.DocumentElement.SelectSingleNode("sendresult/resultcode");
            if (codeNode != null)
            {
                if (!codeNode.InnerText.Equals("1"))
                {
                    codeNode = doc.DocumentElement.SelectSingleNode("sendresult/resultdescription");
                    if (codeNode != null && codeNode.Value != String.Empty)
                    {
                        errorText = codeNode.InnerText;
                        // Keeps only the text after the last "异常信息:" marker, which is five
                        // characters long: "调用失败异常信息:库存不足" becomes "库存不足".
                        int i = errorText.LastIndexOf("异常信息:");
                        if (i != -1)
                        {
                            errorText = errorText.Substring(i + 5);
                        }
                    }
                    else
                    {
                        errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_038");
                        if (string.IsNullOrEmpty(errorText))
                        { errorText = "未知错误原因"; }
                    }
                }
                else
                {
                    b = true;
                }
            }
            else
            {
                errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_038");
                if (string.IsNullOrEmpty(errorText))
                { errorText = "未知错误原因"; }
            }
        }
        catch (Exception ex)
        {
            System.Diagnostics.EventLog.WriteEntry("ex", ex.Message);
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_039");
            if (string.IsNullOrEmpty(errorText))
            {
                errorText = string.Format("解析返回结果时发生故障:返回的数据非XML数据！");
            }

        }
        return b;
    }

    /// <summary>
    /// 返回NC客户数据集
    /// </summary>
    /// <param name="outXml"></param>
    /// <param name="error"></param>
    /// <param name="errorText"></param>
    /// <returns></returns>
    public string ParseResultXml(string outXml, ref string error, ref string errorText)
    {
        DataSet ds = new DataSet();
        // The result always has exactly one row; columns whose elements or attributes are missing
        // stay null.
        DataTable dt = new DataTable();
        dt.Columns.Add("CustomerValue", typeof(string));
        dt.Columns.Add("DepValue", typeof(string));
        dt.Columns.Add("ServerDateTime", typeof(DateTime));
        ds.Tables.Add(dt);
        try
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(outXml);
            XmlNode OutputNode = doc.DocumentElement.SelectSingleNode("content/Customer");

            DataRow dr = dt.NewRow();
            if (OutputNode != null)
            {
                // The value is copied only when both value and code attributes exist; only value
                // is stored.
                if (null != OutputNode.Attributes["value"] && null != OutputNode.Attributes["code"])
                {
                    dr["CustomerValue"] = OutputNode.Attributes["value"].Value; ;
                }
            }
            OutputNode = doc.DocumentElement.SelectSingleNode("content/Department");
            if (OutputNode != null)
            {
                if (null != OutputNode.Attributes["value"] && null != OutputNode.Attributes["code"])
                {
                    dr["DepValue"] = OutputNode.Attributes["value"].Value; ;
                }
            }
            // Stamped with this machine's local time, not a time taken from the reply.
            dr["ServerDateTime"] = DateTime.Now;
            dt.Rows.Add(dr);
            dt.AcceptChanges();
            // The data set is encoded with NetworkUtility before it is returned to the caller.
            return NetworkUtility.EncodeDataSet(ds);
        }
        catch (Exception ex)
        {
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_035");
            if (string.IsNullOrEmpty(errorText))
            { errorText = "解析后台返回数据错误。" + ex.Message; }

            errorText = errorText + ex.Message;
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return error;
        }
    }

    /// <summary>
    /// 调用NC转化
    /// </summary>
    /// <param name="ds"></param>
    /// <param name="xsltName"></param>
    /// <param name="exchangeID"></param>
    /// <returns></returns>
    private XmlDocument TransForNC(DataSet ds, string xsltName, string exchangeID)
    {
        Hashtable htParam = new Hashtable();
        XmlDocument doc;
        string inXml = ds.GetXml();
        // Replaces the DataSet wrapper with workset/workitem (downloaded='true') and adds an XML
        // declaration, which is the input shape the stylesheets match.
        inXml = inXml.Replace("<NewDataSet>", "<?xml version='1.0' encoding='utf-8'?><workset><workitem downloaded='true'>");
        inXml = inXml.Replace("</NewDataSet>", "</workitem></workset>");

        UFIDA.Retail.DataExchange.ServerConfig serverConfig = UFIDA.Retail.DataExchange.ServerConfig.GetConfigObject();
        // Stylesheets are read from bin\NCSCM under the configured install folder.
        string xsltFile = Path.Combine(serverConfig.InstallDir, "bin\\NCSCM\\" + xsltName);
        XslExtObjectForNC XsltScript = new XslExtObjectForNC();

        try
        {
            // Looks for an organization whose id equals the exchange ID and returns its id and
            // code; if there is none, it returns the matching rows from the store info view.
            string sql = string.Format(@"IF EXISTS(SELECT 1 FROM Organization WITH(NOLOCK) WHERE fchrOrgID='{0}') SELECT fchrOrgID AS AccountID,fchrOrgCode AS EAICode FROM Organization  WITH(NOLOCK) WHERE fchrOrgID='{0}' ELSE  SELECT * FROM vw_RM_StoreInfo  WITH(NOLOCK) WHERE ExchangeID='{0}'", EscapeSql(exchangeID));
            DataTable dataStore = SqlAccess.ExecuteDataTable(DatabaseUtility.GetBackConnectionString(), sql);
            // When the lookup does not return exactly one row, AccountID is set to an empty string
            // first; since existing keys are never replaced, the row's AccountID column cannot
            // overwrite it later.
            if (dataStore.Rows.Count != 1)
            {
                if (!htParam.Contains("AccountID"))
                {
                    htParam.Add("AccountID", "");
                }
            }
            //注入总部账套信息
            sql = "SELECT value FROM connparam WITH(NOLOCK) WHERE id='9d043d9a-988e-4090-8a1a-bc8a23a299ef' and name='Account'";
            // The account name is read through the CDXS connection, while the store lookup above
            // uses the back-office connection.
            object dataValue = SqlAccess.ExecuteScalar(DatabaseUtility.GetCDXSConnectionString(), CommandType.Text, sql);
            if (dataValue != null)
            {
                if (!htParam.Contains("Account"))
                {

                    htParam.Add("Account", dataValue.ToString());
                }
            }


            // Each column of the first row becomes a parameter named after the column, unless an
            // earlier step already added that name.
            foreach (DataColumn dc in dataStore.Columns)
            {
                string columnName = dc.ColumnName;
                if (!htParam.Contains(columnName))
                {
                    htParam.Add(columnName, dataStore.Rows[0][dc]);
                }

            }

            XsltArgumentList xslParameter = null;
            MemoryStream stream = null;
            XslCompiledTransform xslTran = null; ;
            if (htParam != null)
            {
                xslParameter = new XsltArgumentList();
                // Every entry becomes a stylesheet parameter with an empty namespace, passed as
                // its string form.
                foreach (object key in htParam.Keys)
                {
                    xslParameter.AddParam(key.ToString(), "", htParam[key].ToString());
                }

            }

            // BackConnection is added after the parameter list is built, so it reaches only the
            // extension object through Init and is never a stylesheet parameter.
            if (!htParam.ContainsKey("BackConnection"))
            {
                htParam.Add("BackConnection", DatabaseUtility.GetBackConnectionString());
            }
            XsltScript.Init(htParam);

            if (XsltScript != null)
            {
                // Stylesheets call the extension object's methods through this namespace URI.
                xslParameter.AddExtensionObject("urn:selsaro_retail_2_u8scm", XsltScript);
            }
            try
            {
                // Compiled stylesheets are shared through OweSaleHandler.htXsltStyle, keyed by
                // full file path; the lock keeps two requests from loading and adding the same key
                // at once.
                lock (OweSaleHandler.htXsltStyle.SyncRoot)
                {
                    if (OweSaleHandler.htXsltStyle.ContainsKey(xsltFile))
                    {
                        xslTran = OweSaleHandler.htXsltStyle[xsltFile] as XslCompiledTransform;
                    }
                    else
                    {
                        xslTran = new XslCompiledTransform();
                        // The two true arguments turn on the XSLT document() function and embedded
                        // script blocks; the null resolver is passed for includes and imports.
                        XsltSettings xslts = new XsltSettings(true, true);
                        xslTran.Load(xsltFile, xslts, null);
                        OweSaleHandler.htXsltStyle.Add(xsltFile, xslTran);
                    }
                }


                stream = new MemoryStream();

                doc = new XmlDocument();
                doc.LoadXml(inXml);
                if (BackSystemHelper.DataLogger != null)
                {
                    BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.FROMPOSTOHEADQUARTERS, LogStatus.BEFORE_TRANSFORM, "在线上传时转换前的数据", inXml);

                }
                // The output goes to a memory stream, which is rewound so it can be read back into
                // a new document below.
                xslTran.Transform(doc, xslParameter, stream);
                doc = null;
                stream.Seek(0, SeekOrigin.Begin);

            }
            catch (Exception ex)
            {
                throw ex;
            }

            doc = new XmlDocument();
            // Reloading the output checks that it is well-formed XML, and it also supplies the
            // text for the after-transform log.
            doc.Load(stream);
            stream.Close();
            inXml = doc.InnerXml;

            if (BackSystemHelper.DataLogger != null)
            {
                BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.FROMPOSTOHEADQUARTERS, LogStatus.AFTER_TRANSFORM, "在线上传时转换后的数据", inXml);
            }
        }
        catch (Exception ex)
        {
            throw new Exception("转换数据错误:" + ex.Message, ex);
        }
        finally
        {
            // Release runs on success and on failure, because Init was called with this call's
            // parameters.
            XsltScript.Release();
        }

        return doc;
    }
    #endregion
}
