/*
 * Maps a handler ID to a web-service handler object, and provides an agent that talks to a
 * back-end EAI endpoint over HTTP. The agent's public entry points (QueryStatus, GetCreditValue,
 * UpdateRelations) read the server address with GetServiceIP, check that it is reachable, post XML
 * through PostToServer, and validate replies with EAIHelper.CheckResultFromEAI. UpdateRelations
 * first decodes a Base64 DataSet and fills in missing account and store columns. It then either
 * writes the data to the back database inside a transaction, or runs it through a cached XSLT and
 * posts each resulting ufinterface node. The agent's languageType field is set only by
 * QueryStatusXml and is read by every message lookup, so the message language depends on which
 * calls ran before. Errors travel as a WebSeriveResult/Error element holding Base64 UTF-8 text.
 */
using System;
using System.Data;
using System.Text;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml;
using System.Collections;
using UFIDA.Retail.Utility;

/// <summary>
///WebServiceHandlerFactory 的摘要说明
/// </summary>
public class WebServiceHandlerFactory
{
    public WebServiceHandlerFactory()
    {
    }

    /// <summary>
    /// Matches handlerID exactly and case-sensitively, and builds a new handler on each call. An
    /// unknown ID, including null, falls to the default branch, so callers never receive null.
    /// </summary>
    public static WebServiceHandlerBase GetWebServiceHandler(string handlerID)
    {

        switch (handlerID)
        {

            case ("StoreStocks"):
                return new StoreStocksWebServiceHandler();
            case ("StoresIP"):
                return new StoresIPWebServiceHandler();
            case ("RequireStocks"):
                return new RequireStocksWebServiceHandler();
            case ("StockReceipts"):
                return new BackSysReceiptHandler();
            case ("StoredCard"):
                return new StoredCardHandler();
            case ("VIPPoint"):
                return new VIPPointHandler();
            case ("OweCustomer"):
                return new OweSaleHandler();
            case ("SN"):
                return new SerialNoHandler();
            case ("Deposit"):
                return new DepositHandler();
            case ("WX"):
                return new WXHandler();
            case ("VIP_U8"):
                return new VIP_U8Handler();
            case ("DiscountCard"):
                return new DiscountCardHandler();
            case ("ChangeNo"):
                return new ChangeNoHandler();
            // Both IDs share one case body and yield the same handler type.
            case ("O2OU8"):
            case ("O2O"):
                return new O2OU8Handler();
                case ("O2ODRP"):
                return new O2ODRPHandler();
            case ("WXPay"):
                return new TenpayHandler();
            case ("AliPay"):
                return new AlipayHandler();
            case ("yilianreport"):
                return new TaldaVelReportHandler();
            case ("einvoice"):
                return new EinvoiceHandler();
            case("SQBPay"):
                return new SQBpayHandler();
            // Any ID not listed above, such as a misspelt one, silently gets the no-op handler
            // rather than an error.
            default:
                return new NoneWebServiceHandler();
        }
    }
}

/// <summary>
/// Builds request XML for the back-end system, posts it, and parses the reply. Instance state
/// (language and IsUpdate) is shared by all calls made on one object.
/// </summary>
public class U8SCMOweCustomerAgent:IOweCustomerAgent
{
    #region 字段、属性
    /// <summary>
    /// Message lookup by resource key. Each lookup in this class falls back to fixed Chinese text
    /// when the lookup returns empty.
    /// </summary>
    U8RM_LanguageLib.GetMessage getms = new U8RM_LanguageLib.GetMessage();
    /// <summary>
    /// Starts as zh-CN and is overwritten only when QueryStatusXml reads the Language field.
    /// </summary>
    private string languageType = "zh-CN";

    /// <summary>
    /// RSA public key in .NET XML key format. RMToken encrypts its token text with it.
    /// </summary>
    const string publicKey = "<RSAKeyValue><Modulus>hmjd9xIrcLH7o8KdQpUSntgRmgXcQH8yeVRpIvWhyNRWiAYXjECteXNwBbfCHbruvrk5S0u0oRh8F6xkujVtssOt0Pd41TBIJ7Wigk8KlzMRYLdd8jTmBuihZKx4i8QdMwwkI+sWOMvG5Bn3SlmbIZsC/1Z+FKQT8nh+BMVx4NU=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>";
    /// <summary>
    /// Read only in PostToServer, where it decides whether a WebException message gets the
    /// localized network-error prefix.
    /// </summary>
    private bool isUpdate;
    public bool IsUpdate
    {
        get { return isUpdate; }
        set { isUpdate = value; }
    }

    #endregion

    #region 建立查询后台的XML

    /// <summary>
    /// 建立查询分销出库单状态XML
    /// </summary>
    /// <param name="queryXml"></param>
    /// <returns></returns>
    private string QueryStatusXml(string queryXml)
    {
        // Reads KeyID, AccountID and Language from the query XML. As a side effect it switches
        // languageType for the later messages of this agent.
        string code = XmlHelper.GetQueryFieldValue(queryXml, "KeyID");
        string accountID = XmlHelper.GetQueryFieldValue(queryXml, "AccountID");
        languageType = XmlHelper.GetQueryFieldValue(queryXml, "Language");
        // Single quotes are doubled so the value stays inside the SQL literal, and a null account
        // ID becomes an empty string.
        string sqlCode = string.Format("SELECT fchrOrgCode FROM Organization WHERE fchrAccountID='{0}'", (accountID ?? "").Replace("'", "''"));
        string accountCode = DatabaseUtility.ExecuteScalar(sqlCode);

        StringBuilder sb = new StringBuilder();
        string access_token = U8BackSystemAgent.getU8Token();
        sb.AppendFormat("<?xml version='1.0' encoding='gb2312'?><ufinterface sender='{0}' receiver='u8' roottag='SQLEXE'  proc='Stock' source='RM' codeexchanged='n' from_account='lsfx' accesss_token='{1}' >", accountCode, access_token);
        // The SQL is placed inside an XML attribute, so quotes are doubled for SQL first and then
        // SecurityElement.Escape is applied for XML. For example, O'1 becomes O''1 and then
        // O&apos;&apos;1. The &quot; entities decode to plain quotes, so the LIKE pattern matches
        // trace text containing succeed="0".
        sb.AppendFormat("<sql value=\" SELECT EventResult FROM EAI_TRACE WITH(NOLOCK) WHERE BizDataKey='{0}' AND EventResult LIKE '%succeed=&quot;0&quot;%' \"/></ufinterface>", System.Security.SecurityElement.Escape((code ?? "").Replace("'", "''")));

        return sb.ToString();
    }

    #endregion

    /// <summary>
    /// 查询出库单状态
    /// </summary>
    /// <param name="queryXml"></param>
    /// <returns></returns>
    public int QueryStatus(string queryXml,ref string message)
    {
        // Returns -99 with a message when the address is missing or unreachable. Otherwise the
        // result is 0 or 1, decided below.
        string backServerIP = this.GetServiceIP();
        if (String.IsNullOrEmpty(backServerIP))
        {
            message = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_030");
            if (String.IsNullOrEmpty(message))
            { message = "无法取得后台系统服务器地址，请检查配置！"; }
            return -99;
        }
        if (!BackSystemHelper.IsBackSystemOnLine(backServerIP))
        {
            message = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_031");
            if (String.IsNullOrEmpty(message))
            { message = "系统无法正常访问后台系统服务器，请确保网络连接正常！"; }
            return -99;
        }

        //发送的URL
        string u8EaiUrl = string.Format("{0}/U8eai/import.asp", backServerIP);
        if (!u8EaiUrl.StartsWith("http://"))
        { u8EaiUrl = "http://" + u8EaiUrl; }

        // PostToServer clears message on entry, so a non-empty message after the call means the
        // post failed.
        string outXml = PostToServer(u8EaiUrl, QueryStatusXml(queryXml), ref message);
        if (String.IsNullOrEmpty(message))
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(outXml);
            // A NewDataSet element with at least one child means the trace query found a row. A
            // reply that is not XML makes LoadXml throw out of this method.
            XmlNode nodeResult = xmlDoc.DocumentElement.SelectSingleNode("//NewDataSet");

            if (nodeResult != null && nodeResult.ChildNodes.Count>0)
            {
                xmlDoc = null;
                return 0;   //分销出库单在U8成功生成，拒绝状态不可处理
            }
        }
        // Reached on a post error, on an empty result set, or when NewDataSet is absent.
        return 1;  //分销出库单在U8中没有生成，拒绝状态可以处理
    }


    /// <summary>
    /// 取信用额度
    /// </summary>
    /// <param name="inXml"></param>
    /// <returns></returns>
    public string GetCreditValue(string inXml)
    {
        string server_xml;

        // Builds the credit query XML from AccountID, CustomerCode and DepartmentCode.
        server_xml = CreateBackQueryXml(inXml);

        string error = "";
        string errorText = "";
        // On a missing address, an offline server or a failed post, error holds the failure and is
        // returned to the caller as is. When the EAI check rejects the reply, error holds the
        // wrapped message and errorText is left as it was.
        string outXml = GetResultFromBack(server_xml, ref error, ref errorText);

        if (!String.IsNullOrEmpty(error))
        {
            if (BackSystemHelper.DataLogger != null)
            { BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.Export, UFIDA.Retail.BackendSystem.LogStatus.StartError, "在线查询信用额度返回错误", errorText); }
            return error;
        }

        // Turns the reply into an encoded one-row DataSet. On a parse failure the returned value
        // and error are the same Base64 error XML.
        string ret = ParseResultXml(outXml, ref error, ref errorText);

        if (!String.IsNullOrEmpty(error))
        {
            if (BackSystemHelper.DataLogger != null)
            { BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.Export, UFIDA.Retail.BackendSystem.LogStatus.StartError, "在线查询信用额度返回错误", errorText); }
            return error;
        }

        return ret;
    }


    /// <summary>
    /// Returns null on success, or an error string otherwise. The BackType field picks the route:
    /// "2" writes to the back database, "1" posts transformed XML. Any other value only rewrites
    /// the data, so it also returns null.
    /// </summary>
    public string UpdateRelations(string inXml)
    {
        string error = "";
        string outXml = "";
        string errorText = "";
        string msg = "";

        //以此确定是基础档案还是单据
        string OperationType = XmlHelper.GetQueryFieldValue(inXml, "OperationType");//基础档案类别（1客户2部门3HS码）
        string AccountID = XmlHelper.GetQueryFieldValue(inXml, "AccountID");

        string exchangeid = XmlHelper.GetQueryFieldValue(inXml, "ExchangeID");
        string fchrStoreDefineID = XmlHelper.GetQueryFieldValue(inXml, "fchrStoreDefineID");
        string uploadXmldata = XmlHelper.GetQueryFieldValue(inXml, "dataset");
        //以此确定发送V8还是SCM
        string backtype = XmlHelper.GetQueryFieldValue(inXml, "BackType");
        // The dataset field must be Base64 of DataSet XML. FormatException is raised here, before
        // the try block, on bad input.
        byte[] bytes = Convert.FromBase64String(uploadXmldata);
        System.IO.MemoryStream readStream = new System.IO.MemoryStream(bytes);
        DataSet ds = new DataSet();
        ds.ReadXml(readStream);
        readStream.Close();
        // Tables whose upper-cased name contains DETAIL get only an account column. All other
        // tables also get a store column. The retailreport and retailreportdetail tables use
        // lower-case column names, and other tables use mixed case. A column that already exists
        // is left untouched.
        foreach (DataTable dt in ds.Tables)
        {
            if (dt.TableName.ToUpper().IndexOf("DETAIL") != -1)
            {
                if (dt.TableName.ToLower() == "retailreportdetail")
                {
                    if (!dt.Columns.Contains("fchraccountid"))
                    {
                        DataColumn dc = new DataColumn("fchraccountid", typeof(string));
                        // Adding a column with a DefaultValue fills that value into rows already
                        // loaded, so every existing row carries the account ID.
                        dc.DefaultValue = AccountID;
                        dt.Columns.Add(dc);
                    }
                }
                else
                {
                    if (!dt.Columns.Contains("fchrAccountID"))
                    {
                        DataColumn dc = new DataColumn("fchrAccountID", typeof(string));
                        dc.DefaultValue = AccountID;
                        dt.Columns.Add(dc);
                    }
                }
            }
            else
            {
                if (dt.TableName.ToLower() == "retailreport")
                {
                    if (!dt.Columns.Contains("fchraccountid"))
                    {
                        DataColumn dc = new DataColumn("fchraccountid", typeof(string));
                        dc.DefaultValue = AccountID;
                        dt.Columns.Add(dc);
                    }
                    if (!dt.Columns.Contains("fchrstoredefineid"))
                    {
                        DataColumn dc = new DataColumn("fchrstoredefineid", typeof(string));
                        dc.DefaultValue = fchrStoreDefineID;
                        dt.Columns.Add(dc);
                    }
                }
                else
                {
                    if (!dt.Columns.Contains("fchrAccountID"))
                    {
                        DataColumn dc = new DataColumn("fchrAccountID", typeof(string));
                        dc.DefaultValue = AccountID;
                        dt.Columns.Add(dc);
                    }
                    if (!dt.Columns.Contains("fchrStoreDefineID"))
                    {
                        DataColumn dc = new DataColumn("fchrStoreDefineID", typeof(string));
                        dc.DefaultValue = fchrStoreDefineID;
                        dt.Columns.Add(dc);
                    }
                }
                // Only these two tables also get a status column defaulting to 1 and an error
                // column defaulting to DBNull.
                if (dt.TableName.ToLower() == "retailreport" || dt.TableName.ToLower() == "gatheringreport")
                {
                    if (!dt.Columns.Contains("ftinCDXSStatus"))
                    {
                        DataColumn dc = new DataColumn("ftinCDXSStatus", typeof(int));
                        dc.DefaultValue = 1;
                        dt.Columns.Add(dc);
                    }
                    if (!dt.Columns.Contains("fchrError"))
                    {
                        DataColumn dc = new DataColumn("fchrError", typeof(string));
                        dc.DefaultValue = DBNull.Value;
                        dt.Columns.Add(dc);
                    }
                }
            }
        }
        // Holds the rewritten DataSet XML, rewound so DownLoadDatas reads it from the start. Only
        // the BackType 2 route reads it, and the finally block closes both writer and stream on
        // every exit.
        System.IO.MemoryStream memStream = new System.IO.MemoryStream();
        System.IO.StreamWriter writer = new System.IO.StreamWriter(memStream);
        writer.Write(ds.GetXml());
        writer.Flush();
        memStream.Seek(0, System.IO.SeekOrigin.Begin);

        BackSystemHelper bsHelper = new BackSystemHelper();

        System.Data.IDbTransaction sqlTran = null;
        System.Data.IDbConnection sqlConn = null;
        try
        {
            if (backtype == "2")
            {
                sqlConn = new System.Data.SqlClient.SqlConnection(DatabaseUtility.GetBackConnectionString());
                if (sqlConn.State != System.Data.ConnectionState.Open)
                { UFIDA.Retail.Utility.SqlAccess.Open(sqlConn as System.Data.SqlClient.SqlConnection); }
                sqlTran = UFIDA.Retail.Utility.SqlAccess.BeginTransaction(sqlConn as System.Data.SqlClient.SqlConnection);
                // Every write goes through sqlTran, so a non-empty error rolls back all of them
                // together. The connection is closed before returning the Base64 error XML.
                bsHelper.DownLoadDatas(sqlTran, AccountID, fchrStoreDefineID, memStream, ref error, ref msg, OperationType);

                if (!string.IsNullOrEmpty(error))
                {
                    outXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(error)) + "</Error></WebSeriveResult>";
                    if (sqlTran != null && sqlTran.Connection != null)
                    {
                        sqlTran.Rollback();
                        if (sqlConn != null)
                        { UFIDA.Retail.Utility.SqlAccess.Close(sqlConn as System.Data.SqlClient.SqlConnection); }
                    }
                    return outXml;
                }

                if (sqlTran != null && sqlTran.Connection != null)
                {
                    sqlTran.Commit();
                    if (sqlConn != null)
                    { UFIDA.Retail.Utility.SqlAccess.Close(sqlConn as System.Data.SqlClient.SqlConnection); }
                }
            }
            if (backtype == "1")
            {
                if (ds != null)
                {
                    if (OperationType == "1")
                    {
                        if (ds.Tables.Contains("RetailReport"))
                        {
                            // Only the RetailReport table is sent for this operation type. When
                            // the table is absent, nothing is posted and the method returns null.
                            XmlDocument xdoc = TransForU8(ds, "RM2SCM_RetailReport.xslt", exchangeid);
                            if (xdoc != null)
                            {
                                // Posts each ufinterface element in document order and stops at
                                // the first one whose reply sets error. Earlier posts have already
                                // reached the server by then.
                                XmlNodeList xnodes = xdoc.DocumentElement.SelectNodes("descendant::ufinterface");
                                error = "";
                                if (xnodes != null && xnodes.Count > 0)
                                {
                                    foreach (XmlNode xnode in xnodes)
                                    {
                                        outXml = GetResultFromBack(xnode.OuterXml, ref error, ref errorText);
                                        if (!string.IsNullOrEmpty(error))
                                        { break; }
                                    }
                                }
                                xdoc = null;
                            }
                        }
                    }
                    else
                    {
                        // GetXml uses column names as element names, so the PaymentWrite transform
                        // receives lower-case element names.
                        foreach (DataTable dt in ds.Tables)
                        {
                            foreach (DataColumn dc in dt.Columns)
                            {
                                dc.ColumnName = dc.ColumnName.ToLower();
                            }
                        }
                        if (string.IsNullOrEmpty(error) && ds.Tables.Contains("PaymentWrite"))
                        {
                            XmlDocument xdoc = TransForU8(ds, "RM2SCM_PaymentWrite.xslt", exchangeid);
                            if (xdoc != null)
                            {
                                XmlNodeList xnodes = xdoc.DocumentElement.SelectNodes("descendant::ufinterface");
                                error = "";
                                if (xnodes != null && xnodes.Count > 0)
                                {
                                    foreach (XmlNode xnode in xnodes)
                                    {
                                        outXml = GetResultFromBack(xnode.OuterXml, ref error, ref errorText);
                                        if (!string.IsNullOrEmpty(error))
                                        { break; }
                                    }
                                }
                                xdoc = null;
                            }
                        }
                    }
                    // error here is the wrapped Base64 XML produced by GetResultFromBack or
                    // CheckResultFromEAI, and it is returned as is.
                    if (!string.IsNullOrEmpty(error))
                    {
                        if (BackSystemHelper.DataLogger != null)
                        { BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.Export, (UFIDA.Retail.BackendSystem.LogStatus)5, "在线提交失败", errorText); }
                        outXml = error;
                        return outXml;
                    }
                }
            }
        }
        catch (Exception exp)
        {
            // Any exception becomes Base64 error XML. For BackType 2, the transaction is rolled
            // back while its connection still exists.
            outXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(exp.Message)) + "</Error></WebSeriveResult>";
            if (backtype == "2")
            {
                if (sqlTran != null && sqlTran.Connection != null)
                { sqlTran.Rollback(); }
                if (sqlConn != null)
                { UFIDA.Retail.Utility.SqlAccess.Close(sqlConn as System.Data.SqlClient.SqlConnection); }
            }
            return outXml;
        }
        finally
        {
            writer.Close();
            memStream.Close();
        }
        // Closes the connection again after a successful commit. Both routes then return null to
        // signal success.
        if (backtype == "2" && sqlConn != null)
        { UFIDA.Retail.Utility.SqlAccess.Close(sqlConn as System.Data.SqlClient.SqlConnection); }

        return null;
    }

    /// <summary>
    /// 创建后台系统所需要的查询XML，由前台查询XML转换而来
    /// 之后发送到后台查询系统
    /// </summary>
    /// <param name="inXml">前台XML</param>
    /// <returns>后台需要的</returns>
    public string CreateBackQueryXml(string inXml)
    {
        // Builds the salecredit query. Customer and department codes are XML-escaped into
        // attributes, while the sender attribute carries the organization code looked up for
        // AccountID.
        string accountID = XmlHelper.GetQueryFieldValue(inXml, "AccountID");
        string custCode = XmlHelper.GetQueryFieldValue(inXml, "CustomerCode");
        string departmentCode = XmlHelper.GetQueryFieldValue(inXml, "DepartmentCode");

        string sql = string.Format("SELECT fchrOrgCode FROM Organization WHERE fchrAccountID='{0}'", (accountID ?? "").Replace("'", "''"));
        string accountCode = DatabaseUtility.ExecuteScalar(sql);

        string access_token = U8BackSystemAgent.getU8Token();

        StringBuilder sb = new StringBuilder();
        sb.AppendFormat(@"<?xml version='1.0' encoding='utf-8'?>
                                <ufinterface roottag='salecredit' source='RM' billtype='' docid='' receiver='' proc='query' codeexchanged='' exportneedexch='' version='2.0' family='销售管理' sender='{0}'  from_account='lsfx' accesss_token='{1}'>
	                                <credit>
		                                <field cCusCode='{2}' cDepCode='{3}' />
	                                </credit>
                                </ufinterface>", accountCode, access_token, System.Security.SecurityElement.Escape(custCode ?? ""), System.Security.SecurityElement.Escape(departmentCode ?? ""));
        return sb.ToString();
    }

    /// <summary>
    /// 取后台服务IP
    /// </summary>
    /// <returns></returns>
    public string GetServiceIP()
    {
        // Reads the ServerName value of one fixed connparam row. Callers treat a null or empty
        // result as "address not configured".
        string strSql = "select value from connparam where id='8C6729EA-B9BF-42B6-AB28-35851B3648D4' and name='ServerName'";
        return DatabaseUtility.ExecuteScalar(strSql, false);
    }

    /// <summary>
    /// 向后台发送请求
    /// </summary>
    /// <param name="serviceUrl">后台URL</param>
    /// <param name="inXml">请求XML</param>
    /// <param name="strError">出错信息</param>
    /// <returns></returns>
    protected string PostToServer(string serviceUrl, string inXml, ref string strError)
    {
        string result = string.Empty;
        // Cleared first, so callers can rely on an empty strError meaning success.
        strError = string.Empty;
        System.IO.Stream stream = null;

        try
        {
            System.Net.HttpWebRequest request = (System.Net.HttpWebRequest)System.Net.HttpWebRequest.Create(serviceUrl);

            request.Method = "POST";
            request.ContentType = "text/xml";
            // 600000 ms is ten minutes, covering both opening the request stream and waiting for
            // the response.
            request.Timeout = 600000;

            System.IO.Stream requestStream = request.GetRequestStream();
            // The body is always sent as UTF-8 bytes, whatever encoding the XML declaration names.
            byte[] postBytes = System.Text.Encoding.UTF8.GetBytes(inXml);
            requestStream.Write(postBytes, 0, postBytes.Length);
            requestStream.Close();

            stream = request.GetResponse().GetResponseStream();
            System.IO.StreamReader reader = new System.IO.StreamReader(stream);
            result = reader.ReadToEnd();
            // An empty response body counts as an error, even though the empty result is still
            // returned.
            if (string.IsNullOrEmpty(result))
            {
                strError = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_036");
                if (String.IsNullOrEmpty(strError))
                { strError = "服务器返回空信息"; }
            }
            stream.Close();
            reader.Close();
        }
        catch (Exception exp)
        {
            // WebExceptions get the localized prefix only when IsUpdate is set. All other
            // exceptions pass their message through unchanged.
            if (exp is System.Net.WebException && isUpdate)
            {
                strError = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_034");
                if (string.IsNullOrEmpty(strError))
                {
                    strError = "网络错误消息头\u0007" + exp.Message;
                }
                strError = strError + exp.Message;
            }
            else
            { strError = exp.Message; }
        }
        finally
        {
            // Runs even when reading fails, so the response stream is not left open.
            if (stream != null)
            { stream.Close(); }
        }
        return result;
    }

    /// <summary>
    /// 获取后台系统（U8服务器）的查询结果xml
    /// </summary>
    /// <param name="queryXml">前台送过来定制消息xml</param>
    /// <param name="error">如果出错，此为Base64XML格式，也就是输出xml</param>
    /// <param name="errorText">如果出错，此为错误描述文本</param>
    /// <returns>后台返回的xml；取不到服务地址时为null，发送出错时为错误xml</returns>
    public string GetResultFromBack(string queryXml, ref string error, ref string errorText)
    {
        //获取服务IP
        string backServerIP = this.GetServiceIP();
        // Missing address or offline server: returns null, with error holding Base64 error XML and
        // errorText holding the plain message.
        if (String.IsNullOrEmpty(backServerIP))
        {
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_030");
            if (String.IsNullOrEmpty(errorText))
            { errorText = "无法取得后台系统服务器地址，请检查配置！"; }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }
        if (!BackSystemHelper.IsBackSystemOnLine(backServerIP))
        {
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_031");
            if (String.IsNullOrEmpty(errorText))
            { errorText = "系统无法正常访问后台系统服务器，请确保网络连接正常！"; }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }


        //发送的URL
        string u8EaiUrl = string.Format("{0}/U8eai/import.asp", backServerIP);
        if (!u8EaiUrl.StartsWith("http://"))
        { u8EaiUrl = "http://" + u8EaiUrl; }

        UFIDA.Retail.Utility.Tracer.WriteLine("U8服务地址" + u8EaiUrl);
        UFIDA.Retail.Utility.Tracer.WriteLine("查询Xml:");
        UFIDA.Retail.Utility.Tracer.WriteLine(queryXml);

        string outXml = PostToServer(u8EaiUrl, queryXml, ref error);

        // On a post failure, error keeps the plain message from PostToServer, and the wrapped form
        // is what gets returned.
        if (!string.IsNullOrEmpty(error))
        {
            errorText = error;
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(error)) + "</Error></WebSeriveResult>";
        }

        // When the reply reports failure, error is replaced with wrapped XML, but the raw reply is
        // still returned. Callers must therefore test error, not the return value.
        EAIHelper.CheckResultFromEAI(outXml, ref error, languageType);//检查eai的返回结果


        UFIDA.Retail.Utility.Tracer.WriteLine("查询结果Xml:");
        UFIDA.Retail.Utility.Tracer.WriteLine(outXml);

        return outXml;
    }

    /// <summary>
    /// 解析后台系统返回的结果xml
    /// </summary>
    /// <param name="outXml"></param>
    /// <param name="error"></param>
    /// <param name="errorText"></param>
    /// <returns></returns>
    public string ParseResultXml(string outXml, ref string error, ref string errorText)
    {
        // Builds a one-row table. For example, content/Customer with code="C1" and value="5000"
        // gives CustomerValue "5000". A node missing either attribute leaves its column DBNull.
        // ServerDateTime is local time on this server.
        DataSet ds = new DataSet();
        DataTable dt = new DataTable();
        dt.Columns.Add("CustomerValue", typeof(string));
        dt.Columns.Add("DepValue", typeof(string));
        dt.Columns.Add("ServerDateTime", typeof(DateTime));
        ds.Tables.Add(dt);

        try
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(outXml);

            XmlNode nodeResult = xmlDoc.DocumentElement.SelectSingleNode("content/Customer");
            DataRow row = dt.NewRow();
            if (nodeResult != null && nodeResult.Attributes["value"] != null && nodeResult.Attributes["code"] != null)
            {
                row["CustomerValue"] = nodeResult.Attributes["value"].Value;
            }
            nodeResult = xmlDoc.DocumentElement.SelectSingleNode("content/Department");
            if (nodeResult != null && nodeResult.Attributes["value"] != null && nodeResult.Attributes["code"] != null)
            {
                row["DepValue"] = nodeResult.Attributes["value"].Value;
            }
            row["ServerDateTime"] = DateTime.Now;
            dt.Rows.Add(row);
            dt.AcceptChanges();

            // The encoded DataSet is the success result that GetCreditValue passes back to its
            // caller.
            return NetworkUtility.EncodeDataSet(ds);
        }
        catch (Exception exp)
        {
            // A reply that is not XML, or that lacks a document element, lands here. The same
            // Base64 error XML is both stored in error and returned.
            errorText = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_035");
            if (string.IsNullOrEmpty(errorText))
            {
                errorText = "解析后台返回数据错误。" + exp.Message;
            }
            else
            {
                errorText = errorText + exp.Message;
            }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return error;
        }
    }

    private XmlDocument TransForU8(DataSet ds, string xsltName, string exchangeID)
    {
        Hashtable htParameters = new Hashtable();
        XmlDocument xmlDoc;
        string xml = ds.GetXml();
        string token = RMToken();
        // Replaces the root by plain text substitution, so this takes effect only when the GetXml
        // root element is exactly NewDataSet. The token from RMToken goes into the new root's
        // attribute.
        xml = xml.Replace("<NewDataSet>", "<?xml version='1.0' encoding='utf-8'?><workset from_account='lsfx' accesss_token='" + token + "'><workitem downloaded='true'>");
        xml = xml.Replace("</NewDataSet>", "</workitem></workset>");
        UFIDA.Retail.DataExchange.ServerConfig config = UFIDA.Retail.DataExchange.ServerConfig.GetConfigObject();
        string xsltPath = System.IO.Path.Combine(config.InstallDir, @"bin\U8SCM\" + xsltName);
        UFIDA.Retail.BackendSystem.XslExtObjectForSCM extObj = new UFIDA.Retail.BackendSystem.XslExtObjectForSCM();

        string sendXml = null;
        try
        {
            // Looks the ID up as an organization ID first. Only if no organization matches does it
            // read the store view by ExchangeID.
            string sqlStr = string.Format("IF EXISTS(SELECT 1 FROM Organization WITH(NOLOCK) WHERE fchrOrgID='{0}') SELECT fchrOrgID AS AccountID,fchrOrgCode AS EAICode FROM Organization  WITH(NOLOCK) WHERE fchrOrgID='{0}' ELSE  SELECT * FROM vw_RM_StoreInfo  WITH(NOLOCK) WHERE ExchangeID='{0}'", (exchangeID ?? "").Replace("'", "''"));
            DataTable dt = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(DatabaseUtility.GetBackConnectionString(), sqlStr);
            // When the lookup does not return exactly one row, AccountID is preset to empty and
            // the row's own AccountID column is skipped. With zero rows, reading Rows[0] throws
            // and surfaces as the wrapped conversion error.
            if (dt.Rows.Count != 1 && !htParameters.Contains("AccountID"))
            {
                htParameters.Add("AccountID", "");
            }
            foreach (DataColumn dc in dt.Columns)
            {
                string strName = dc.ColumnName;
                if (!htParameters.Contains(strName))
                {
                    htParameters.Add(strName, dt.Rows[0][dc]);
                }
            }

            System.Xml.Xsl.XsltArgumentList argList = null;
            System.IO.MemoryStream memStream = null;
            System.Xml.Xsl.XslCompiledTransform xslTrans = null;
            if (htParameters != null)
            {
                argList = new System.Xml.Xsl.XsltArgumentList();
                foreach (string str in htParameters.Keys)
                {
                    // Each column of the first row becomes an XSLT parameter with an empty
                    // namespace, passed as its string form.
                    argList.AddParam(str, "", htParameters[str].ToString());
                }
            }
            // Registered under the urn namespace so the stylesheet can call it. The finally block
            // below releases it.
            extObj.Init(DatabaseUtility.GetBackConnectionString());
            if (extObj != null)
            {
                argList.AddExtensionObject("urn:ufsoft_retail_2_u8scm", extObj);
            }
            try
            {
                // Compiled transforms are cached by full path in a table shared with
                // OweSaleHandler, and the lock guards concurrent first loads. XsltSettings(true,
                // true) enables the document() function and embedded script.
                lock (OweSaleHandler.htXsltStyle.SyncRoot)
                {
                    if (OweSaleHandler.htXsltStyle.ContainsKey(xsltPath))
                    {
                        xslTrans = OweSaleHandler.htXsltStyle[xsltPath] as System.Xml.Xsl.XslCompiledTransform;
                    }
                    else
                    {
                        xslTrans = new System.Xml.Xsl.XslCompiledTransform();
                        System.Xml.Xsl.XsltSettings stys = new System.Xml.Xsl.XsltSettings(true, true);
                        xslTrans.Load(xsltPath, stys, null);
                        OweSaleHandler.htXsltStyle.Add(xsltPath, xslTrans);
                    }
                }

                memStream = new System.IO.MemoryStream();
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(xml);
                if (BackSystemHelper.DataLogger != null) { BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.Export, UFIDA.Retail.BackendSystem.LogStatus.End, "在线上传时转换前的数据", xml); }
                // Writes the transform output into memory, then rewinds it so XmlDocument.Load
                // reads from the beginning.
                xslTrans.Transform(doc, argList, memStream);
                doc = null;
                memStream.Seek(0, System.IO.SeekOrigin.Begin);

            }
            catch (Exception exp)
            {
                throw exp;
            }

            xmlDoc = new XmlDocument();
            xmlDoc.Load(memStream);
            memStream.Close();
            sendXml = xmlDoc.InnerXml;
            if (BackSystemHelper.DataLogger != null) { BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.Export, UFIDA.Retail.BackendSystem.LogStatus.Running, "在线上传时转换后的数据", sendXml); }
        }
        catch (Exception exp)
        {
            // Any failure in the lookup, load or transform is rethrown with a conversion-error
            // prefix, and the original is kept as the inner exception.
            throw new Exception("转换数据错误:" + exp.Message, exp);
        }
        finally
        {
            extObj.Release();
        }

        return xmlDoc;
    }

    /// <summary>
    /// Encrypts a #-separated text made of fixed parts and the current local time. Because hh is
    /// the 12-hour specifier, hour 15 is written as 03. Encryption failures are logged and give an
    /// empty token.
    /// </summary>
    private string RMToken()
    {
        string strtoken = "";
        try
        {
            string servertime = DateTime.Now.ToString("yyyyMMddhhmmss");
            string str = "open#lsfx#" + servertime + "#24";
            strtoken = RSAEncrypt(publicKey, str);
        }
        catch (Exception exp)
        {
            if (BackSystemHelper.DataLogger != null){BackSystemHelper.DataLogger.AddDataItemLog(UFIDA.Retail.BackendSystem.LogDirection.Export, UFIDA.Retail.BackendSystem.LogStatus.Running, "生成加密出错", exp.Message);}
        }
        return strtoken;

    }

    /// <summary>
    /// false selects PKCS#1 v1.5 padding. The content's UTF-8 bytes must fit the key size less 11
    /// bytes, or Encrypt throws. The output is Base64.
    /// </summary>
    public static string RSAEncrypt(string publickey, string content)
    {
        System.Security.Cryptography.RSACryptoServiceProvider rsa = new System.Security.Cryptography.RSACryptoServiceProvider();
        rsa.FromXmlString(publickey);
        byte[] data = rsa.Encrypt(Encoding.UTF8.GetBytes(content), false);
        return Convert.ToBase64String(data);
    }

    /// <summary>
    /// Reverses RSAEncrypt: it needs XML that includes the private key parameters, the same
    /// padding, and Base64 input.
    /// </summary>
    public static string RSADecrypt(string privatekey, string content)
    {
        System.Security.Cryptography.RSACryptoServiceProvider rsa = new System.Security.Cryptography.RSACryptoServiceProvider();
        rsa.FromXmlString(privatekey);
        byte[] data = rsa.Decrypt(Convert.FromBase64String(content), false);
        return Encoding.UTF8.GetString(data);
    }
}

/// <summary>
/// Static checks that turn back-end replies into Base64 error XML and return true when an error was
/// found.
/// </summary>
public class EAIHelper
{
    public EAIHelper()
    {

    }

    /// <summary>
    /// 从EAI中取可能的XML错误，如无错误；返回 false
    /// </summary>
    /// <param name="xml"></param>
    /// <param name="strError"></param>
    /// <returns></returns>
    public static bool CheckResultFromEAI(string xml, ref string strError, string language1)
    {
        // strError is not cleared first, so text already in it counts as an error. Only a root
        // whose roottag is "return" (case-insensitive) is inspected. Any other root passes, and so
        // does a missing roottag attribute.
        bool result;
        U8RM_LanguageLib.GetMessage GetMessage = new U8RM_LanguageLib.GetMessage();
        string language = language1;
        // For empty input the message set here is then replaced by the exception message that
        // LoadXml throws.
        if (string.IsNullOrEmpty(xml))
        {
            strError = "参数不合法！";
        }

        try
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(xml);
            UFIDA.Retail.Utility.Tracer.WriteLine(xml);

            if (xmlDoc.DocumentElement.GetAttribute("roottag").ToLower().Equals("return"))
            {
                XmlElement childNode = xmlDoc.DocumentElement.FirstChild as XmlElement;
                if (childNode != null)
                {
                    if (childNode.Name.ToLower().Equals("item"))
                    {
                        string succeed = childNode.GetAttribute("succeed");
                        string message = childNode.GetAttribute("dsc");
                        string str1 = GetMessage.GetLangeMessage(language, "RES_STR_MESSAGE_ClsStoredCard_041");
                        if (string.IsNullOrEmpty(str1))
                        {
                            str1 = "U8EAI处理错误";
                        }
                        string str2 = GetMessage.GetLangeMessage(language, "RES_STR_MESSAGE_ClsStoredCard_042");
                        if (string.IsNullOrEmpty(str2))
                        {
                            str2 = "请检查U8EAI相关配置";
                        }
                        // Any succeed value other than "0", including a missing attribute read as
                        // "", is an error. For example, succeed="3" dsc="bad" gives
                        // "[str1]：bad(3)，str2".
                        if (!succeed.Equals("0"))
                        {
                            strError = "[" + str1 + "]：{0}({1})，" + str2;
                            strError = string.Format(strError, message, succeed);
                        }
                    }
                    else
                    {
                        strError = GetMessage.GetLangeMessage(language, "RES_STR_MESSAGE_ClsStoredCard_038");
                        if (string.IsNullOrEmpty(strError))
                        {
                            strError = "未知错误原因！";
                        }
                    }
                }
                else
                {
                    strError = GetMessage.GetLangeMessage(language, "RES_STR_MESSAGE_ClsStoredCard_038");
                    if (string.IsNullOrEmpty(strError))
                    {
                        strError = "未知错误原因！";
                    }
                }
            }
        }
        catch (Exception exp)
        {
            strError = exp.Message;
        }
        // true means an error was found. In that case strError is wrapped as Base64 error XML
        // before returning.
        if (string.IsNullOrEmpty(strError))
        {
            result = false;
        }
        else
        {
            result = true;
        }
        if (!string.IsNullOrEmpty(strError))
        {
            strError = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strError)) + "</Error></WebSeriveResult>";
        }

        return result;
    }

    /// <summary>
    /// 从UE中取可能的XML错误，如无错误；返回 false
    /// </summary>
    /// <param name="xml"></param>
    /// <param name="strError"></param>
    /// <returns></returns>
    public static bool CheckResultFromUE(string xml, ref string strError, ref string code, string language1)
    {
        // The root element's text must be JSON. DeserializeXmlNode makes its single top-level
        // property the root, so {"r":{"code":"1"}} yields root r with child code "1".
        if (string.IsNullOrEmpty(xml))
        {
            strError = "参数不合法！";
        }

        try
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(xml);
            string jsonXml = xmlDoc.DocumentElement.InnerText;
            if (jsonXml != "")
            {
                try
                {
                    xmlDoc = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(jsonXml);
                    if (xmlDoc != null)
                    {
                        // code is written back through the ref parameter even on failure. Any
                        // value other than "1" takes the msg text as the error, and a missing code
                        // or msg node ends up as an exception message.
                        code = xmlDoc.DocumentElement.SelectSingleNode("code").InnerText;
                        if (code != "1")
                        {
                            strError = xmlDoc.DocumentElement.SelectSingleNode("msg").InnerText;
                            UFIDA.Retail.Utility.Tracer.WriteLine("查询结果Xml2:" + strError);
                        }
                    }
                    else
                    {
                        strError = "U会员请求返回异常";
                    }
                }
                catch (Exception exp)
                {
                    strError = exp.Message;
                }
            }
            else
            {
                strError = "U会员请求返回异常";
            }
        }
        catch (Exception exp)
        {
            strError = exp.Message;
        }
        // false means success. Otherwise strError is wrapped as Base64 error XML and true is
        // returned.
        if (string.IsNullOrEmpty(strError))
        {
            return false;
        }
        else
        {
            if (!string.IsNullOrEmpty(strError))
            {
                strError = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strError)) + "</Error></WebSeriveResult>";
            }
            return true;
        }
    }
}
