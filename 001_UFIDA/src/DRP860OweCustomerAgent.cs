/*
 * Connects the POS to a back-end distribution system through SOAP web services. The query paths
 * (QueryStatus, GetCreditValue) build a DRPServices request XML, send it through GetResultFromBack
 * and read the reply. GetResultFromBack resolves the server from the connparam table and checks
 * that it is online before calling. UpdateRelations uploads a base64 DataSet in one of two ways:
 * it loads it straight into the back-end database inside a transaction, or it XSLT-transforms it
 * (TransForDRP) and posts each resulting Data node through WriteResultFromBack. Failures travel
 * through ref strings as a WebSeriveResult/Error envelope holding base64 UTF-8 text. The
 * languageType and isUpdate fields carry state from one call to the next on the same instance.
 */
using System;
using System.Collections;
using System.Linq;
using System.Web;
using System.Data;
using System.Xml;
using System.Xml.Xsl;
using System.IO;
using DrpStocksWebservices;
using U8DrpU8Webservices;
using UFIDA.Retail.BackendSystem;
using UFIDA.Retail.Utility;
using UFIDA.Retail.DataExchange;
using System.Data.SqlClient;
using System.Threading;
using System.Text;
using System.Web.Services.Protocols;

public class DRP860OweCustomerAgent : IOweCustomerAgent
{
    /// <summary>
    /// Looks up localized message text by language and resource key; wherever a lookup comes back
    /// empty, the caller falls back to a hard-coded Chinese message.
    /// </summary>
    U8RM_LanguageLib.GetMessage getms = new U8RM_LanguageLib.GetMessage();
    /// <summary>
    /// Only QueryStatus overwrites this, from the query's Language field, so every other method
    /// uses the value left by the last QueryStatus call on this instance, or zh-CN if none was
    /// made.
    /// </summary>
    private string languageType = "zh-CN";
    /// <summary>
    /// Read only in WriteResultFromBack: when true, a WebException during the write adds a
    /// network-error header to the error text.
    /// </summary>
    private bool isUpdate=false;
    public bool IsUpdate
    {
        get
        {
            return isUpdate;
        }
        set
        {
            isUpdate = value;
        }
    }

    /// <summary>
    /// 仅仅POS用于销售记录确认状态
    /// 查询到值=0：已确认，如果退票状态，表示同意退票。如果是收款单，表示回写需要收款金额，并且不在线维护金额。
    /// 如果是新增，表示可以进行下一步操作，状态=1.表示未确认。
    /// </summary>
    public int QueryStatus(string queryXml, ref string message)
    {
        // Each field is read from the query XML through XmlHelper; a field that is absent gives
        // null, which the branches below treat as "not equal" to every constant.
        string fchrid = XmlHelper.GetQueryFieldValue(queryXml, "KeyID");
        string vouchType = XmlHelper.GetQueryFieldValue(queryXml, "VouchType");
        string accountID = XmlHelper.GetQueryFieldValue(queryXml, "AccountID");
        string psState = XmlHelper.GetQueryFieldValue(queryXml, "PresellState");
        this.languageType = XmlHelper.GetQueryFieldValue(queryXml, "Language");
        // Maps the account ID to its organization ID for BaseDataTargetOrgID; single quotes are
        // doubled so the value stays inside the SQL string literal.
        string qsql = string.Format("SELECT fchrOrgID FROM Organization WHERE fchrAccountID='{0}'", accountID == null ? null : accountID.Replace("'", "''"));
        string srcOrgID = DatabaseUtility.ExecuteScalar(qsql);
        string xmlQuery = "";
        // VouchType "2" asks for a payment (getRetailPayment filtered by fchrGatheringReportID);
        // every other value, null included, asks for a retail sale-out by fchrRetailReportID.
        if (vouchType != "2")
        {
            // SecurityElement.Escape keeps quotes and angle brackets in the values from breaking
            // out of the attribute values.
            xmlQuery = string.Format("<DRPServices><Service>" +
                      "<Settings><Username Value=''/><Password Value=''/></Settings>" +
                      "<RefData>" +
                      "<Data FunctionNO='getRetailSaleOut'  BaseDataTargetOrgID='{0}'>" +
                          "<Row Filter='fchrRetailReportID' Value='{1}'/>" +
                      "</Data>" +
                      "</RefData>" +
                      "</Service></DRPServices>", System.Security.SecurityElement.Escape(srcOrgID), System.Security.SecurityElement.Escape(fchrid));
        }
        else
        {
            xmlQuery = string.Format("<DRPServices><Service>" +
                      "<Settings><Username Value=''/><Password Value=''/></Settings>" +
                      "<RefData>" +
                      "<Data FunctionNO='getRetailPayment'  BaseDataTargetOrgID='{0}'>" +
                          "<Row Filter='fchrGatheringReportID' Value='{1}'/>" +
                      "</Data>" +
                      "</RefData>" +
                      "</Service></DRPServices>", System.Security.SecurityElement.Escape(srcOrgID), System.Security.SecurityElement.Escape(fchrid));
        }
        string error = "";
        // The error envelope is discarded here; only the readable text in message reaches the
        // caller.
        string xmlResult = this.GetResultFromBack(xmlQuery, ref error, ref message);
        // GetResultFromBack returns null when the server is unconfigured or offline, and an empty
        // string when the service call throws, so all three cases report 1 (not confirmed).
        if (string.IsNullOrEmpty(xmlResult))
        {
            return 1;
        }
        else
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(xmlResult);
            // Only the first Row in the reply is examined, for its fbitAffirm and fchrPaymentNo
            // elements.
            XmlNode nodeState = doc.SelectSingleNode("//Row/fbitAffirm");
            XmlNode nodeNo = doc.SelectSingleNode("//Row/fchrPaymentNo");
            if (nodeState != null || nodeNo != null)
            {
                XmlAttribute attrState = null;
                XmlAttribute attrNo = null;
                if (nodeState != null)
                {
                    attrState = nodeState.Attributes["Value"];
                }
                if (nodeNo != null)
                {
                    attrNo = nodeNo.Attributes["Value"];
                }
                if (attrState != null ||attrNo!=null)
                {
                    // A non-empty fbitAffirm value decides the result before fchrPaymentNo is
                    // looked at.
                    if (attrState != null && !string.IsNullOrEmpty(attrState.Value))
                    {
                        //4- 不支持预定
                        if (psState == "4")
                        {
                            // With PresellState "4", only an affirm value of "1" counts as
                            // confirmed; for example, Value="0" returns 1. Any other PresellState
                            // returns 0 for any non-empty affirm value.
                            if (attrState.Value == "1")
                            {
                                return 0;
                            }
                            else
                            {
                                return 1;
                            }

                        }
                        else
                        {
                            return 0;
                        }
                    }
                    else if (attrNo != null && !string.IsNullOrEmpty(attrNo.Value))
                    {
                        // A reply that has no usable fbitAffirm but does have a non-empty
                        // fchrPaymentNo Value is treated as confirmed.
                        return 0;
                    }
                    else
                    {
                        return 1;
                    }
                   
                }
                else
                {
                    return 1;
                }
            }
            else
            {
                return 1;
            }
        }
    }
    public string GetCreditValue(string inXml)
    {
        // Builds the request, sends it and parses the reply. If either step fails, it logs and
        // returns the error envelope in place of the encoded DataSet, so the caller gets one or
        // the other from the same string.
        string backQueryXml = CreateBackQueryXml(inXml);
        string error = "";
        string message = "";
        string backQueryResult = GetResultFromBack(backQueryXml, ref error, ref message);
        if (!string.IsNullOrEmpty(error))
        {
            if (BackSystemHelper.DataLogger != null)
            {
                // message holds the readable text set by GetResultFromBack or ParseResultXml; the
                // log gets that text rather than the base64 envelope.
                BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.BackToPos, LogStatus.Fail, "在线查询信用额度返回错误", message);
            }
            return error;
        }
        string data = ParseResultXml(backQueryResult, ref error, ref message);
        if (!string.IsNullOrEmpty(error))
        {
            if (BackSystemHelper.DataLogger != null)
            {
                BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.BackToPos, LogStatus.Fail, "在线查询信用额度返回错误", message);
            }
            return error;
        }
        return data;
    }
    public string UpdateRelations(string relationXml)
    {
        string error = "";
        string errorText = "";
        string message = "";
        string msg = "";
        // Fields used below: AccountID and fchrStoreDefineID fill missing columns, BackType picks
        // the upload path, and OperationType picks the stylesheet.
        string operationType = XmlHelper.GetQueryFieldValue(relationXml, "OperationType");
        string exchangeID = XmlHelper.GetQueryFieldValue(relationXml, "ExchangeID");
        string fchrAcountID = XmlHelper.GetQueryFieldValue(relationXml, "AccountID");
        string fchrStoreDefineID = XmlHelper.GetQueryFieldValue(relationXml, "fchrStoreDefineID");
        string dataset = XmlHelper.GetQueryFieldValue(relationXml, "dataset");
        string backType = XmlHelper.GetQueryFieldValue(relationXml, "BackType");
        // The dataset field is the base64 form of DataSet XML. A missing field makes
        // FromBase64String throw here, before the try block, so that exception reaches the caller.
        byte[] datas = Convert.FromBase64String(dataset);
        MemoryStream stream = new MemoryStream(datas);
        DataSet ds = new DataSet();
        ds.ReadXml(stream);
        stream.Close();

        //补充缺少的账套ID、门店ID及状态列
        foreach (DataTable dt in ds.Tables)
        {
            // Any table whose name contains DETAIL, in any case, is a detail table and gets only
            // the account column; every other table gets the account and store columns.
            if (dt.TableName.ToUpper().IndexOf("DETAIL") != -1)
            {
                // retailreportdetail and retailreport get lowercase column names; all other tables
                // get mixed-case ones.
                if (dt.TableName.ToLower() == "retailreportdetail")
                {
                    if (!dt.Columns.Contains("fchraccountid"))
                    {
                        DataColumn dcDetailAID = new DataColumn("fchraccountid", typeof(string));
                        // The DefaultValue supplies the account ID for the rows in the column
                        // being added.
                        dcDetailAID.DefaultValue = fchrAcountID;
                        dt.Columns.Add(dcDetailAID);
                    }
                }
                else if (!dt.Columns.Contains("fchrAccountID"))
                {
                    DataColumn dcDetailAID = new DataColumn("fchrAccountID", typeof(string));
                    dcDetailAID.DefaultValue = fchrAcountID;
                    dt.Columns.Add(dcDetailAID);
                }
            }
            else
            {
                if (dt.TableName.ToLower() == "retailreport")
                {
                    if (!dt.Columns.Contains("fchraccountid"))
                    {
                        DataColumn dcAID = new DataColumn("fchraccountid", typeof(string));
                        dcAID.DefaultValue = fchrAcountID;
                        dt.Columns.Add(dcAID);
                    }
                    if (!dt.Columns.Contains("fchrstoredefineid"))
                    {
                        DataColumn dcDIDRetailReport = new DataColumn("fchrStoreDefineID", typeof(string));
                        dcDIDRetailReport.DefaultValue = fchrStoreDefineID;
                        dt.Columns.Add(dcDIDRetailReport);
                    }
                }
                else
                {
                    if (!dt.Columns.Contains("fchrAccountID"))
                    {
                        DataColumn dcAID = new DataColumn("fchrAccountID", typeof(string));
                        dcAID.DefaultValue = fchrAcountID;
                        dt.Columns.Add(dcAID);
                    }
                    if (!dt.Columns.Contains("fchrStoreDefineID"))
                    {
                        DataColumn dcDID = new DataColumn("fchrStoreDefineID", typeof(string));
                        dcDID.DefaultValue = fchrStoreDefineID;
                        dt.Columns.Add(dcDID);
                    }
                }
                // Only the two header tables get the status column (default 1) and an empty
                // fchrError column.
                if (dt.TableName.ToLower() == "retailreport" || dt.TableName.ToLower() == "gatheringreport")
                {
                    if (!dt.Columns.Contains("ftinCDXSStatus"))
                    {
                        DataColumn dcStatus = new DataColumn("ftinCDXSStatus", typeof(int));
                        dcStatus.DefaultValue = 1;
                        dt.Columns.Add(dcStatus);
                    }
                    if (!dt.Columns.Contains("fchrError"))
                    {
                        DataColumn dcError = new DataColumn("fchrError", typeof(string));
                        dcError.DefaultValue = DBNull.Value;
                        dt.Columns.Add(dcError);
                    }
                }
            }
        }
        using (MemoryStream memStream = new MemoryStream())
        {
            using (StreamWriter sw = new StreamWriter(memStream))
            {
                // The DataSet XML is written to memStream and the stream is rewound, so
                // DownLoadDatas reads it from the start.
                sw.Write(ds.GetXml());
                sw.Flush();
                memStream.Seek(0, SeekOrigin.Begin);
                Tracer.WriteLine(ds.GetXml());
                BackSystemHelper obj = new BackSystemHelper();
                IDbTransaction transaction = null;
                SqlConnection dbConn = null;
                try
                {
                    // BackType "2" loads the data straight into the back-end database; BackType
                    // "1" transforms and posts it. Any other value does neither and falls through
                    // to return null.
                    if (backType == "2")
                    {
                        dbConn = new SqlConnection(DatabaseUtility.GetBackConnectionString());
                        if (dbConn.State != ConnectionState.Open)
                        {
                            UFIDA.Retail.Utility.SqlAccess.Open(dbConn as SqlConnection);

                        }
                        // All of DownLoadDatas runs in one transaction, so a reported error rolls
                        // back every row it wrote.
                        transaction = UFIDA.Retail.Utility.SqlAccess.BeginTransaction(dbConn as SqlConnection);
                        // A non-empty error from DownLoadDatas is wrapped into the envelope and
                        // returned after a rollback; otherwise the transaction is committed and
                        // the connection closed.
                        obj.DownLoadDatas(transaction, fchrAcountID, fchrStoreDefineID, memStream, ref error, ref message, operationType);
                        if (!string.IsNullOrEmpty(error))
                        {
                            msg = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(error)) + "</Error></WebSeriveResult>";
                            if (transaction != null && transaction.Connection != null)
                            {
                                transaction.Rollback();
                                if (dbConn != null)
                                    UFIDA.Retail.Utility.SqlAccess.Close(dbConn as SqlConnection);
                            }
                            return msg;
                        }
                        if (transaction != null && transaction.Connection != null)
                        {
                            transaction.Commit();
                            if (dbConn != null)
                                UFIDA.Retail.Utility.SqlAccess.Close(dbConn as SqlConnection);
                        }
                    }
                    if (backType == "1" && ds != null)
                    {
                        // OperationType "1" uploads a RetailReport table with the retail
                        // stylesheet. Any other operation type uploads a PaymentWrite table with
                        // the payment stylesheet. If the matching table is missing, nothing is
                        // sent.
                        if (operationType == "1")
                        {
                            if (ds.Tables.Contains("RetailReport"))
                            {
                                error = "";
                                XmlDocument xd = TransForDRP(ds, "RM2SCM_RetailReport.xslt", exchangeID);
                                if (xd != null)
                                {
                                    // Each Data element of the transformed document is posted on
                                    // its own. The loop stops at the first post whose error comes
                                    // back non-empty, and later nodes are not sent.
                                    XmlNodeList nodes = xd.DocumentElement.SelectNodes("descendant::Data");
                                    error = "";
                                    if (nodes != null && nodes.Count > 0)
                                    {
                                        foreach (XmlNode node in nodes)
                                        {
                                            // msg keeps the data returned by the last post, but on
                                            // success the method still returns null.
                                            msg = WriteResultFromBack(node.OuterXml, ref error, ref errorText);
                                            if (!string.IsNullOrEmpty(error))
                                            {
                                                break;
                                            }
                                        }
                                    }

                                    xd = null;
                                }
                            }
                        }
                        else if (ds.Tables.Contains("PaymentWrite"))
                        {
                            // Every column of every table is renamed to lower case before the
                            // payment transform, so the XML the stylesheet receives uses lowercase
                            // element names.
                            foreach (DataTable tmpDt in ds.Tables)//转换为小写
                            {
                                foreach (DataColumn dc in tmpDt.Columns)
                                {
                                    dc.ColumnName = dc.ColumnName.ToLower();
                                }
                            }
                            error = "";
                            XmlDocument xd = TransForDRP(ds, "RM2SCM_PaymentWrite.xslt", exchangeID);
                            if (xd != null)
                            {
                                XmlNodeList nodes = xd.DocumentElement.SelectNodes("descendant::Data");
                                error = "";
                                if (nodes != null && nodes.Count > 0)
                                {
                                    foreach (XmlNode node in nodes)
                                    {
                                        msg = WriteResultFromBack(node.OuterXml, ref error, ref errorText);
                                        if (!string.IsNullOrEmpty(error))
                                        {
                                            break;
                                        }
                                    }
                                }
                                xd = null;
                            }
                        }
                        // error holds the envelope built by WriteResultFromBack; errorText, the
                        // readable form, goes to the log.
                        if (!string.IsNullOrEmpty(error))
                        {
                            if (BackSystemHelper.DataLogger != null)
                            {
                                BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.BackToPos, LogStatus.Fail, "在线提交失败", errorText);
                            }
                            msg = error;
                            return msg;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any exception, including one from TransForDRP, becomes an envelope of its
                    // message. On the database path the transaction is rolled back and the
                    // connection closed first.
                    msg = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
                    if (backType == "2")
                    {
                        if (transaction != null && transaction.Connection != null)
                        {
                            transaction.Rollback();
                        }
                        if (dbConn != null)
                            UFIDA.Retail.Utility.SqlAccess.Close(dbConn as SqlConnection);
                    }
                    return msg;
                }
                finally
                {
                    // The writer and stream are closed here on every exit path, including the
                    // early returns inside the try.
                    sw.Close();
                    memStream.Close();
                }
                if (backType == "2" && dbConn != null)
                {
                    UFIDA.Retail.Utility.SqlAccess.Close(dbConn as SqlConnection);
                }
                // null means success to the caller; every failure returns an error envelope.
                return null;

            }
        }
    }
    /// <summary>
    /// Returns the transformed document, or throws with a conversion-error prefix. The input is the
    /// DataSet XML with its NewDataSet root replaced by workset/workitem downloaded='true', plus a
    /// GB2312 declaration. Stylesheet parameters come from the organization or store row matched by
    /// exchangeID.
    /// </summary>
    private XmlDocument TransForDRP(DataSet ds, string xsltName, string exchangeID)
    {
        Hashtable hasArguments = new Hashtable();
        XmlDocument xmlDoc2;
        string dsXML = ds.GetXml();
        //修改XML表头以及一点错误。
        dsXML = dsXML.Replace("<NewDataSet>", "<?xml version='1.0' encoding='GB2312'?><workset><workitem downloaded='true'>");
        dsXML = dsXML.Replace("</NewDataSet>", "</workitem></workset>");
        //读取服务器配置，取得安装路径
        ServerConfig config = ServerConfig.GetConfigObject();
        // The stylesheet file is looked up under bin\U8DRP in the configured install directory.
        string xslName = Path.Combine(config.InstallDir, "bin\\U8DRP\\" + xsltName);
        XslExtObjectForSCM xd = new XslExtObjectForSCM();
        string strXML = null;
        try
        {
            //定义帐套相关的默认参数
            string commadtext = string.Format("IF EXISTS(SELECT 1 FROM Organization WITH(NOLOCK) WHERE fchrOrgID='{0}') " +
                "SELECT fchrOrgID AS AccountID,fchrOrgCode AS EAICode FROM Organization  WITH(NOLOCK) WHERE fchrOrgID='{0}' " +
                "ELSE "+
                " SELECT * FROM vw_RM_StoreInfo  WITH(NOLOCK) WHERE ExchangeID='{0}'", exchangeID == null ? null : exchangeID.Replace("'", "''"));
            DataTable dtStore = SqlAccess.ExecuteDataTable(DatabaseUtility.GetBackConnectionString(), commadtext);
            // If the lookup does not return exactly one row, AccountID is fixed to an empty string
            // first, and the loop below leaves it as is. With zero rows, Rows[0] throws and the
            // outer catch rethrows with the conversion-error prefix. With several rows, only the
            // first row is used.
            if (dtStore.Rows.Count != 1 && !hasArguments.Contains("AccountID"))
                hasArguments.Add("AccountID", "");
            foreach(DataColumn dc in dtStore.Columns)
            {
                string cname = dc.ColumnName;
                if(!hasArguments.Contains(cname))
                    hasArguments.Add(cname, dtStore.Rows[0][dc]);
            }
            XsltArgumentList argList = null;
            MemoryStream outStream = null;
            XslCompiledTransform xslt = null;
            if (hasArguments != null)
            {
                argList = new XsltArgumentList();
                foreach (string key in hasArguments.Keys)
                {
                    // Every parameter is passed as a string in the empty namespace; a DBNull
                    // column becomes an empty string through ToString.
                    argList.AddParam(key, "", hasArguments[key].ToString());
                }
            }
            // The extension object gets the back-end connection string and is registered under the
            // urn namespace so the stylesheet can call it; the finally block below releases it.
            xd.Init(DatabaseUtility.GetBackConnectionString());
            //添加extObject到argList
            if (xd != null)
            {
                argList.AddExtensionObject("urn:selsaro_retail_2_u8scm", xd);
            }
            try
            {
                // Compiled stylesheets are cached in OweSaleHandler.htXsltStyle by full path. The
                // lookup and the add share one lock, so concurrent requests compile a given file
                // at most once.
                lock (OweSaleHandler.htXsltStyle.SyncRoot)
                {
                    // 检查是否有需要转换的样式表
                    if (OweSaleHandler.htXsltStyle.ContainsKey(xslName))
                    {
                        xslt = OweSaleHandler.htXsltStyle[xslName] as XslCompiledTransform;
                    }
                    else
                    {
                        xslt = new XslCompiledTransform();
                        // XsltSettings(true, true) enables the document() function and embedded
                        // script in the stylesheet.
                        XsltSettings xslSettings = new XsltSettings(true, true);
                        xslt.Load(xslName, xslSettings, null);
                        OweSaleHandler.htXsltStyle.Add(xslName, xslt);
                    }
                }
                outStream = new MemoryStream();
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(dsXML);
                if (BackSystemHelper.DataLogger != null)
                {
                    BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.BackToPos, LogStatus.TransStart, "在线上传时转换前的数据", dsXML);
                }

                xslt.Transform(xmlDoc, argList, outStream);
                xmlDoc = null;
                // The output stream is rewound so xmlDoc2 loads the transform result from its
                // beginning.
                outStream.Seek(0, SeekOrigin.Begin);
            }
            catch (Exception ex1)
            {
                throw ex1;
            }
            xmlDoc2 = new XmlDocument();
            xmlDoc2.Load(outStream);
            outStream.Close();

            strXML = xmlDoc2.OuterXml;
            if (BackSystemHelper.DataLogger != null)
            {
                BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.BackToPos, LogStatus.TransEnd, "在线上传时转换后的数据", strXML);
            }
        }
        catch (Exception ex)
        {
            // Every failure inside, including XSLT load or transform errors, is rethrown with a
            // conversion-error prefix and the original as inner exception.
            throw new Exception("转换数据错误:" + ex.Message, ex);
        }
        finally
        {
            xd.Release();
        }
        return xmlDoc2;
    }
    public string CreateBackQueryXml(string inXml)
    {
        string accountID = XmlHelper.GetQueryFieldValue(inXml, "AccountID");
        string customerID = XmlHelper.GetQueryFieldValue(inXml, "CustomerID");
        StringBuilder  sb = new StringBuilder();
        // Unlike QueryStatus, the AccountID is used directly as BaseDataTargetOrgID without
        // mapping it to an organization ID.
        sb.AppendFormat("<DRPServices><Service><Settings><Username Value=''/><Password Value=''/></Settings><RefData><Data FunctionNO='getCustomerCreditForRetail'  BaseDataTargetOrgID='{0}'><Row Filter='CustomerID' Value='{1}'/></Data></RefData></Service></DRPServices>", System.Security.SecurityElement.Escape(accountID), System.Security.SecurityElement.Escape(customerID));

        return sb.ToString();
    }
    /// <summary>
    /// 查询数据库中的服务器配置信息，返回相应的URL
    /// </summary>
    public string GetServiceIP()
    {
        // Reads the ServerName value from the connparam row with this fixed id; callers treat a
        // null or empty result as "not configured".
        string sql = @"select value from connparam where id='9B06A7F7-E663-4E49-B74E-3D9A27B690FC' and name='ServerName'";
        return DatabaseUtility.ExecuteScalar(sql, false);
    }
    /// <summary>
    /// Returns null when the server address is missing or the server is offline, an empty string
    /// when the service call throws, and otherwise the service's reply XML. On failure, error gets
    /// the base64 envelope and errorText the readable message.
    /// </summary>
    public string GetResultFromBack(string queryXml, ref string error, ref string errorText)    
    {
        string serverIP = GetServiceIP();
        if (string.IsNullOrEmpty(serverIP))
        {
            errorText = this.getms.GetLangeMessage(languageType,"RES_STR_MESSAGE_ClsStoredCard_030");
            if (string.IsNullOrEmpty(errorText))
            {
                errorText = "无法取得后台系统服务器地址，请检查配置！";
            }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }
        if (!BackSystemHelper.IsBackSystemOnLine(serverIP))
        {
            errorText = this.getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_031");
            if (string.IsNullOrEmpty(errorText))
            {
                errorText = "系统无法正常访问后台系统服务器，请确保网络连接正常！";
            }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }

        string result = string.Empty;
        string webservice_url = null;
        DrpStocksWebservices.IECHService service = new DrpStocksWebservices.IECHService();
        // The proxy timeout is in milliseconds: 1000 * 60 * 10 gives 600000, that is 10 minutes.
        service.Timeout = 1000 * 60 * 10;//10分钟
        webservice_url = string.Format("{0}/DRPWebService/U8DRP_IExchange.asmx", serverIP);
        if (!webservice_url.StartsWith("http://"))
        {
            webservice_url = "http://" + webservice_url;
        }
        service.Url = webservice_url;
        try
        {
            result = service.TemplateGetXML(queryXml);
        }
        catch (Exception exp)
        {
            errorText = this.getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_032");
            if (string.IsNullOrEmpty(errorText))
            {
                errorText = "从分销查询库存失败：" + exp.Message;
            }
            else
            {
                // The localized prefix is followed by the exception's own message.
                errorText = errorText+exp.Message;
            }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
        }
        return result;
    }
    /// <summary>
    /// Returns the data the Syncho service fills through its ref argument, or an error envelope. It
    /// returns null when the server is offline. When the server address is missing, it returns the
    /// envelope itself. Callers decide success by whether error is empty after the call.
    /// </summary>
    public string WriteResultFromBack(string queryXml, ref string error, ref string errorText)
    {
        string result = string.Empty;
        string data = "";
        bool isNetExp = false;
        try
        {
            string serverIP = GetServiceIP();
            if (string.IsNullOrEmpty(serverIP))
            {
                errorText = this.getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_030");
                if (string.IsNullOrEmpty(errorText))
                {
                    errorText = "无法取得后台系统服务器地址，请检查配置！";
                }
                error = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
                return error;
            }
            if (!BackSystemHelper.IsBackSystemOnLine(serverIP))
            {
                errorText = this.getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_031");
                if (string.IsNullOrEmpty(errorText))
                {
                    errorText = "系统无法正常访问后台系统服务器，请确保网络连接正常！";
                }
                error = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
                return null;
            }

            string webservice_Syncho_url = string.Format("{0}/DRPWebService/U8DRP_Syncho.asmx", serverIP);
            if (!webservice_Syncho_url.StartsWith("http://"))
            {
                webservice_Syncho_url = "http://" + webservice_Syncho_url;
            }
            U8DRP_SynchoWS U8DRP_SynchoService_proxy = new U8DRP_SynchoWS(webservice_Syncho_url);
            U8DRP_SynchoService_proxy.Timeout = 1000 * 60 * 10;//10分钟
            // WriteDataEntry reports failure through its ref error and fills data through its ref
            // data.
            result = U8DRP_SynchoService_proxy.WriteDataEntry(queryXml, ref data, ref error);
            if (string.IsNullOrEmpty(error))
            {
                errorText = error;
                // When the service reports no error, its trimmed return value is moved into error.
                // A non-empty return value is therefore handled by the block below as a failure
                // message, and only an empty return counts as success.
                error = result.Trim();
            }
            else
            {
                errorText = this.getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_033");
                if (string.IsNullOrEmpty(errorText))
                {
                    errorText = "从分销返回失败：" + error;
                }
                else
                {
                    errorText = errorText + error;
                }
                // In this branch the returned value becomes an envelope in place of the service's
                // data. error still holds the raw service text for the block below.
                data = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception exp)
        {
            if (exp is System.Net.WebException)
            {
                // A WebException is flagged as a network error only when IsUpdate is true; any
                // other exception is reported without the header.
                if (this.IsUpdate)
                {
                    isNetExp = true;
                }
            }
            errorText = exp.Message;
            error = exp.Message;
        }
        if (!string.IsNullOrEmpty(error))
        {
            // Rebuilds errorText from the raw error with the localized prefix, which replaces any
            // text set above, and then turns error into the base64 envelope.
            errorText = this.getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_033");
            if (string.IsNullOrEmpty(errorText))
            {
                errorText = "从分销返回失败：" + error;
            }
            else
            {
                errorText = errorText + error;
            }
            if(isNetExp)
            {
                string errorHeader = this.getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_034");
                if (string.IsNullOrEmpty(errorHeader))
                {
                    // Fallback network-error header used when the localized header is missing; it
                    // ends with a \a control character before the message text.
                    errorText = "网络错误消息头\a" + errorText;
                }                    
                else
                {
                    errorText = errorHeader + errorText;
                }
                    
            }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";

        }
        return data;
    }
    /// <summary>
    /// Builds a one-row DataSet with CustomerValue taken from the first Row/flotCreditRemain Value
    /// directly under the root. DepValue is left empty and ServerDateTime is set to the local time.
    /// The result is returned encoded by NetworkUtility.EncodeDataSet.
    /// </summary>
    public string ParseResultXml(string outXml, ref string error, ref string errorText)
    {
        DataSet query = new DataSet();
        DataTable dt = new DataTable();
        dt.Columns.Add("CustomerValue", typeof(string));
        dt.Columns.Add("DepValue", typeof(string));
        dt.Columns.Add("ServerDateTime", typeof(DateTime));
        query.Tables.Add(dt);
        try
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(outXml);
            DataRow dr = dt.NewRow();
            XmlNode node = doc.DocumentElement.SelectSingleNode("Row/flotCreditRemain");
            // A reply without this node still succeeds; CustomerValue is then left as DBNull.
            if (node != null && node.Attributes["Value"] != null)
            {
                dr["CustomerValue"] = node.Attributes["Value"].Value;
            }
            dr["ServerDateTime"] = DateTime.Now;
            dt.Rows.Add(dr);
            dt.AcceptChanges();
            return NetworkUtility.EncodeDataSet(query);
        }
        catch (Exception ex)
        {
            // Null, empty or malformed XML ends here: the envelope is returned and also placed in
            // error, which is how GetCreditValue detects the failure.
            errorText = this.getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_035");
            if (string.IsNullOrEmpty(errorText))
            {
                errorText = "解析后台返回数据错误。" + ex.Message;
            }
            else
            {
                errorText = errorText + ex.Message;
            }
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return error;
        }
    }
}
