/*
 * Answers online-to-offline e-commerce order requests from the retail front end by sending XML to
 * a U8 EAI endpoint over HTTP and returning base64-wrapped results. GetResult decrypts the request
 * and reads its MyFilter fields. It then routes queries through CreateBackQueryXml,
 * GetResultFromBack and ParseResultXml, and routes shipping, return and termination requests
 * through TransForU8 or CreateBackUpdateXml followed by GetResultFromBack. Both conversion methods
 * map data with XSLT stylesheets, compiled once and kept in the static htXsltStyle cache under a
 * lock. Request logging goes through the shared BackSystemHelper.DataLogger, which GetECOrder and
 * UpdateECOrder install when the ECvouch data item for the caller has logging enabled. Separate
 * helpers post JSON to a U-member server.
 */
#region
using System;
using System.Data;
using System.Xml;
using System.IO;
using System.Xml.Xsl;
using System.Text;
using System.Net;
using System.Security;
using U8RM_LanguageLib;
using System.Collections;
using UFIDA.Retail.Utility;
using UFIDA.Retail.BackendSystem;
using UFIDA.U8.RM.Lib.Business.U8RM_TaldaVel;
#endregion

public class O2OU8Handler : WebServiceHandlerBase
{
	private DataSet dsStoredCard;

	/// <summary>
	/// When true, the account code comes from fchrU8EAICode looked up by fchrOrgID instead of
	/// fchrOrgCode looked up by fchrAccountID. TransForU8 also switches to its DRP store query.
	/// </summary>
	public bool IsDRPRequest = false;

	private GetMessage getms = new GetMessage();

	/// <summary>
	/// Set by GetResult on every call and passed to the EAI result checks. If GetResultFromBack is
	/// called on an instance that never went through GetResult, "zh-CN" is used.
	/// </summary>
	private string languageType = "zh-CN";

	/// <summary>
	/// Static cache of compiled stylesheets keyed by full file path, shared by every instance. All
	/// reads and writes go through a lock on its SyncRoot.
	/// </summary>
	public static Hashtable htXsltStyle = new Hashtable();

    public O2OU8Handler()
        : base()
    {
    }

    /// <summary>
    /// 处理系统的查询请求，实现IEAIHandler的同名方法
    /// </summary>
    /// <param name="queryXml"></param>
    /// <returns></returns>
    public override string GetResult(string queryXml)
    {
        string fintType;
        string returnXml = "";
        // The whole request arrives DES-encrypted. Every later field lookup works on this
        // decrypted XML, never on queryXml.
        String strqueryXml = DESCryptoServiceHelper.Decrypt(queryXml);
        Tracer.WriteLine(strqueryXml);

        // Both values come from the private GetQueryFieldValue. It returns null when no MyFilter
        // element carries the field, so a missing fintType falls through to the final empty-string
        // return.
        fintType = GetQueryFieldValue(strqueryXml, "fintType");
        //多语言
        languageType = GetQueryFieldValue(strqueryXml, "Language");
        // An absent or empty Language filter falls back to Simplified Chinese. This keeps later
        // EAI error checks from receiving null.
        if (string.IsNullOrEmpty(languageType))
        {
            languageType = "zh-CN";
        }

        try
        {
            // Types 0 and 3 are both queries; CreateBackQueryXml later tells them apart, using a
            // trade query for 0 and a refund query for any other value.
            if (fintType == "0" || fintType == "3") // 查询
            {
                returnXml = GetECOrder(strqueryXml);
                return returnXml;
            }
            else if (fintType == "1")     // 发货
            {
                // UpdateECOrder returns the already wrapped error XML on failure and null on
                // success, so a successful ship, terminate or return passes null back to the
                // caller.
                returnXml = UpdateECOrder(strqueryXml, fintType);
                return returnXml;
            }
            else if (fintType == "2")     // 终止
            {
                returnXml = UpdateECOrder(strqueryXml, fintType);
                return returnXml;
            }
            else if (fintType == "4")     // 退货单回传
            {
                returnXml = UpdateECOrder(strqueryXml, fintType);
                return returnXml;
            }
            else
                return "";
        }
        catch (Exception exp)
        {
            Logger.WriteLine(exp.Message);
            // Any exception from the branches, including XSLT and SQL failures that the conversion
            // methods rethrow, is reported as the message's UTF-8 bytes in base64 inside an Error
            // element, for example "abc" becomes <Error>YWJj</Error>.
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(exp.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 转换转换并提交到后台电商DataSet
    /// </summary>
    /// <param name="order"></param>
    /// <param name="error"></param>
    /// <param name="errorText"></param>
    /// <returns></returns>
    public string UpdateECOrder(DataSet ds, string inXml, ref string strError, ref string strErrorText)
    {
        // This overload takes an already loaded DataSet, converts it with the RM-to-SCM stylesheet
        // and logs the result before posting. Errors come back through the ref strings, not as
        // exceptions.
        string strInXml = TransForU8(ds, inXml, ref strError, ref strErrorText);
        if (BackSystemHelper.DataLogger != null)
        {
            BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.OutSide, LogStatus.CreateOutPutXml, "在线调用电商订单的数据", strInXml);
        }
        return GetResultFromBack(strInXml, ref strError, ref strErrorText);
    }

    public string UpdateECOrder(string inXml, string operationType)
    {
        string strError = string.Empty;
        string strErrorText = string.Empty;
        string outXml = string.Empty;
        string sEIB = string.Empty;
        // The ExchangeID picks the ECvouch data item that controls logging. When it is empty or no
        // row matches, the static DataLogger is left as it was.
        string id = XmlHelper.GetQueryFieldValue(inXml, Fields.ExchangeID);
        if (!string.IsNullOrEmpty(id))
        {
            string sql = "SELECT id,logenabled FROM dataitem WITH(NOLOCK) WHERE dataconsumerid='" + EscapeSql(id) + "' AND [name]='ECvouch'";
            DataTable table = SqlAccess.ExecuteDataTable(DatabaseUtility.GetCDXSConnectionString(), sql);
            if (table != null && table.Rows.Count > 0)
            {
                DataRow row = table.Rows[0];
                if (row["id"] != null)
                {
                    sEIB = row["id"].ToString();
                    // Logging is turned on only when the id is non-empty and logenabled reads
                    // "true" case-insensitively. A new DataItemLog then replaces the shared static
                    // logger for every later call.
                    if (!string.IsNullOrEmpty(sEIB) && row["logenabled"].ToString().ToLower() == "true")
                    {
                        BackSystemHelper.DataLogger = new DataItemLog(sEIB);
                    }
                }
            }
        }
        // Ship (1) and return (4) both carry the order as a base64-encoded DataSet XML in the
        // "dataset" filter. Convert.FromBase64String throws on a missing or malformed value, and
        // GetResult turns that into an error result.
        if (operationType == "1" || operationType == "4")
        {
            string base64Str = XmlHelper.GetQueryFieldValue(inXml, "dataset");//获取单据数据集
            byte[] dataset = Convert.FromBase64String(base64Str);
            MemoryStream stream = new MemoryStream(dataset);
            DataSet ds = new DataSet();
            ds.ReadXml(stream);
            stream.Close();
            // The converted XML is posted, and the response body is discarded. Only strError,
            // filled by GetResultFromBack, decides the outcome.
            outXml = TransForU8(ds, inXml, ref strError, ref strErrorText);
            GetResultFromBack(outXml, ref strError, ref strErrorText);
        }
        else if (operationType == "2")
        {
            //终止
            outXml = CreateBackUpdateXml(inXml);
            if (BackSystemHelper.DataLogger != null)
            {
                BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.OutSide, LogStatus.DealInputXmlFail, "在线调用电商订单终止:", outXml);
            }
            GetResultFromBack(outXml, ref strError, ref strErrorText);
        }
        // strError is already wrapped WebSeriveResult XML at this point. Only ship and terminate
        // failures are logged; return (4) failures are returned without a log entry.
        if (!string.IsNullOrEmpty(strError))
        {
            if (BackSystemHelper.DataLogger != null)
            {
                if (operationType == "1")
                {
                    BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.OutSide, LogStatus.DealInputXmlFail, "在线调用电商订单发货返回错误", strErrorText);
                }
                else if (operationType == "2")
                {
                    BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.OutSide, LogStatus.DealInputXmlFail, "在线终止电商订单返回错误", strErrorText);
                }
            }
            return strError;
        }
        return null;
    }

    /// <summary>
    /// Returns 0 on success and -1 when posting or parsing reports an error. The parsed rows reach
    /// the caller only through orders, and ParseResultXml fills it only when the caller passes a
    /// DataSet that already exists, not null.
    /// </summary>
    public int QueryECOrderStatus(string inXml, ref DataSet orders)
    {
        string strInXml = CreateBackQueryXml(inXml);
        string strError = "";
        string strErrorText = "";

        string strResult = GetResultFromBack(strInXml, ref strError, ref strErrorText);

        if (!string.IsNullOrEmpty(strError))
        {
            if (BackSystemHelper.DataLogger != null)
            {
                BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.OutSide, LogStatus.InitalizeFail, "在线查询U8电商订单返回错误", strErrorText);
            }
            return -1;
        }

        // A conversion failure throws from ParseResultXml rather than setting strError, so it
        // propagates to this method's caller instead of returning -1.
        ParseResultXml(strResult, inXml, ref strError, ref strErrorText, ref orders);

        if (!string.IsNullOrEmpty(strError))
        {
            if (BackSystemHelper.DataLogger != null)
            {
                BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.OutSide, LogStatus.InitalizeFail, "在线查询U8电商订单返回错误", strErrorText);
            }
            return -1;
        }
        return 0;
    }

    /// <summary>
    /// 根据CRM传入的查询条件获取EC订单信息
    /// </summary>
    /// <param name="order">调用后台查询EC订单时传入的查询Xml参数(CRM格式)</param>
    public string GetECOrder(string inXml)
    {
        string gId = XmlHelper.GetQueryFieldValue(inXml, Fields.ExchangeID);
        string sEIB = string.Empty;
        if (!string.IsNullOrEmpty(gId))
        {
            string sql = "SELECT id,logenabled FROM dataitem WITH(NOLOCK) WHERE dataconsumerid='" + EscapeSql(gId) + "' AND [name]='ECvouch'";
            DataTable table = SqlAccess.ExecuteDataTable(DatabaseUtility.GetCDXSConnectionString(), sql);
            if (table != null && table.Rows.Count > 0)
            {
                DataRow row = table.Rows[0];
                if (row["id"] != null)
                {
                    sEIB = row["id"].ToString();
                    if (!string.IsNullOrEmpty(sEIB) && row["logenabled"].ToString().ToLower() == "true")
                    {
                        BackSystemHelper.DataLogger = new DataItemLog(sEIB);
                    }
                }
            }
        }
        // The query XML already carries the token and account code. GetAutherXml inside
        // GetResultFromBack therefore passes it on unchanged unless the token came back empty.
        string strInXml = CreateBackQueryXml(inXml);
        string strError = "";
        string strErrorText = "";
        if (BackSystemHelper.DataLogger != null)
        {
            BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.OutSide, LogStatus.DealInputXmlFail, "在线查询电商订单", strInXml);
        }
        string strResult = GetResultFromBack(strInXml, ref strError, ref strErrorText);

        if (!string.IsNullOrEmpty(strError))
        {
            if (BackSystemHelper.DataLogger != null)
            {
                BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.OutSide, LogStatus.InitalizeFail, "在线查询电商订单返回错误", strErrorText);
            }
            return strError;
        }

        // This overload passes a null DataSet, so the transformed XML is only returned, not loaded
        // into rows.
        string ResultXmlStr = ParseResultXml(strResult, inXml, ref strError, ref strErrorText);

        if (!string.IsNullOrEmpty(strError))
        {
            if (BackSystemHelper.DataLogger != null)
            {
                BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.OutSide, LogStatus.InitalizeFail, "在线查询电商订单解析错误", strErrorText);
            }
            return strError;
        }
        // The successful result is base64 of the transformed XML's UTF-8 bytes, the same encoding
        // used for errors but without an Error element.
        return "<WebSeriveResult>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ResultXmlStr)) + "</WebSeriveResult>";
    }

    /// <summary>
    /// 转换请求串：前台向U8请求查询  inxml-->outxml
    /// </summary>
    /// <param name="inXml"></param>
    /// <returns></returns>
    public string CreateBackQueryXml(string inXml)
    {
        // fintType is read through the MyFilter-based private helper, while every other filter
        // goes through XmlHelper. The value here decides which of the two templates is built.
        string fintType = GetQueryFieldValue(inXml, "fintType");
        string AccountID = XmlHelper.GetQueryFieldValue(inXml, Fields.AccountID);			//帐套标识
        string startdate = XmlHelper.GetQueryFieldValue(inXml, EcOrderFilter.startdate); 	//开始时间
        string enddate = XmlHelper.GetQueryFieldValue(inXml, EcOrderFilter.enddate);		//结束时间
        string cusperson = XmlHelper.GetQueryFieldValue(inXml, EcOrderFilter.cusperson);     //收货人姓名
        string mobileno = XmlHelper.GetQueryFieldValue(inXml, EcOrderFilter.mobileno);   	//收货人手机
        string tradecode = XmlHelper.GetQueryFieldValue(inXml, EcOrderFilter.tradecode);		//外部单号(网单号)
        string memberno = XmlHelper.GetQueryFieldValue(inXml, EcOrderFilter.memberno);		//会员卡号
        string items = XmlHelper.GetQueryFieldValue(inXml, EcOrderFilter.items);		    //存货编码
        string ecOrderID = XmlHelper.GetQueryFieldValue(inXml, Fields.ecOrderID);         //电商订单的标识

        string WarehouseId = XmlHelper.GetQueryFieldValue(inXml, EcOrderFilter.WarehouseId);// 仓库标识
        string StoreCode = XmlHelper.GetQueryFieldValue(inXml, EcOrderFilter.StoreCode); // 人人店编码 
        string pickupcode = XmlHelper.GetQueryFieldValue(inXml, "pickupcode"); // 提货码
        string backwaybillcode = XmlHelper.GetQueryFieldValue(inXml, EcOrderFilter.backwaybillcode); // 退货物流单号
        string sql = string.Empty;
        string strWarehouseCode = string.Empty;
        // When a warehouse id is given, its code replaces the store filter. StoreCode is cleared
        // so the back end filters by warehouse only; with no warehouse, cwhcode is sent empty and
        // the store code is kept.
        if (!string.IsNullOrEmpty(WarehouseId))
        {
            sql = string.Format("SELECT fchrWhCode FROM warehouse WHERE fchrWareHouseID='{0}'", EscapeSql(WarehouseId));
            strWarehouseCode = DatabaseUtility.ExecuteScalar(sql);
            StoreCode = "";
        }


        // The sender attribute is the organization code for the account. A missing row gives
        // whatever ExecuteScalar returns for no result, and the value is sent as is.
        sql = string.Format("SELECT fchrOrgCode FROM Organization WITH(NOLOCK) WHERE fchrAccountID='{0}'", EscapeSql(AccountID));
        string accountCode = DatabaseUtility.ExecuteScalar(sql);
        StringBuilder sb = new StringBuilder();
        string Token = U8BackSystemAgent.getU8Token();
        // Only "0" builds the eb_trade_o2o query with the pickup code. Any other value, in
        // practice 3 from GetResult, builds the eb_refund_o2o query, which sends the return
        // waybill code as sid and the mobile as original_receiver_mobile.
        if (fintType == "0")   // 发货获取查询XML
        {
            sb.AppendFormat(
                @"<?xml version='1.0' encoding='utf-8'?> 
                                <ufinterface roottag='eb_trade_o2o' paginate='0' source='RM' billtype='' docid='' receiver='' proc='query' codeexchanged='' exportneedexch='' version='2.0' family='电商订单中心' sender='{0}' from_account='lsfx' accesss_token='{1}'> 
                                <eb_trade_o2o> 
                                <field starttime='{2}' endtime='{3}' receiver_name='{4}' receiver_mobile='{5}' tid='{6}' buyer_nick='{7}' cinvcode='{8}' autoid='{9}' cwhcode='{10}' cstorecode='{11}' cPickupCode='{12}'/> 
                                </eb_trade_o2o> 
                                </ufinterface>
                                ", EscapeXml(accountCode), EscapeXml(Token), EscapeXml(startdate), EscapeXml(enddate), EscapeXml(cusperson), EscapeXml(mobileno), EscapeXml(tradecode), EscapeXml(memberno), EscapeXml(items), EscapeXml(ecOrderID), EscapeXml(strWarehouseCode), EscapeXml(StoreCode), EscapeXml(pickupcode));
        }
        else
        {//退货信息查询
            // Every inserted value passes through EscapeXml because the template quotes attributes
            // with single quotes. A receiver name such as O'Neil becomes O&apos;Neil and cannot
            // end the attribute early.
            sb.AppendFormat(
                @"<?xml version='1.0' encoding='utf-8'?> 
                                <ufinterface roottag='eb_refund_o2o' paginate='0' source='RM' billtype='' docid='' receiver='' proc='query' codeexchanged='' exportneedexch='' version='2.0' family='电商订单中心' sender='{0}'  from_account='lsfx' accesss_token='{1}'> 
                                <eb_refund_o2o> 
                                <field starttime='{2}' endtime='{3}' receiver_name='{4}' original_receiver_mobile='{5}' tid='{6}' buyer_nick='{7}' cinvcode='{8}' autoid='{9}' cwhcode='{10}' cstorecode='{11}' sid='{12}'/> 
                                </eb_refund_o2o> 
                                </ufinterface>
                                ", EscapeXml(accountCode), EscapeXml(Token), EscapeXml(startdate), EscapeXml(enddate), EscapeXml(cusperson), EscapeXml(mobileno), EscapeXml(tradecode), EscapeXml(memberno), EscapeXml(items), EscapeXml(ecOrderID), EscapeXml(strWarehouseCode), EscapeXml(StoreCode), EscapeXml(backwaybillcode));
        }
        return sb.ToString();
    }

    /// <summary>
    /// 转换请求串：前台向U8请求修改
    /// </summary>
    /// <param name="inXml"></param>
    /// <returns></returns>
    public string CreateBackUpdateXml(string inXml)
    {
        string AccountID = XmlHelper.GetQueryFieldValue(inXml, Fields.AccountID);			//帐套标识
        string U8ECOrderID = XmlHelper.GetQueryFieldValue(inXml, Fields.fchrECOrderID);		//U8电商订单的标识
        string U8ECOrderCode = XmlHelper.GetQueryFieldValue(inXml, Fields.fchrECOrderCode);	//U8电商订单的号
        string fintType = XmlHelper.GetQueryFieldValue(inXml, Fields.fintType);	//U8电商订单的类型
        string Token = U8BackSystemAgent.getU8Token();
        string codesql = string.Empty;
        // DRP requests treat AccountID as an organization id and send its U8 EAI code. Other
        // requests look up the organization code by account id, as CreateBackQueryXml does.
        if (IsDRPRequest)
        {
            codesql = String.Format("SELECT fchrU8EAICode AS EAICode FROM Organization  WITH(NOLOCK) WHERE fchrOrgID='{0}'", EscapeSql(AccountID));
        }
        else
        {
            codesql = String.Format("SELECT fchrOrgCode FROM Organization WITH(NOLOCK) WHERE fchrAccountID='{0}'", EscapeSql(AccountID));
        }
        string accountCode = DatabaseUtility.ExecuteScalar(codesql);
        string outXml = string.Empty;

        // The template is chosen by the fintType filter read here, not by the caller's operation
        // type. Values other than 2 and 4 leave outXml empty.
        if (fintType == "2")
        {
            string outxmltemplate =
                @"<?xml version='1.0' encoding='utf-8'?> 
                                        <ufinterface roottag='eb_o2o_update' paginate='0' source='RM' billtype='' docid='' receiver='u8' codeexchanged='' exportneedexch='' version='2.0' family='电商订单中心' sender='{0}' proc='Add'  from_account='lsfx' accesss_token='{1}'> 
                                            <eb_o2o_update>
                                                <header>
                                                     <outid>{2}</outid>
                                                     <autoid>{3}</autoid>
                                                     <o2o_status>2</o2o_status>
                                                </header>
                                            </eb_o2o_update>
                                        </ufinterface>";
            // Termination sends an empty outid and the U8 order id as autoid, with o2o_status
            // fixed at 2 in the template.
            outXml = string.Format(outxmltemplate, EscapeXml(accountCode), EscapeXml(Token), "", EscapeXml(U8ECOrderID));
        }
        else if (fintType == "4")//退货终止
        {
            // Return termination identifies the refund only by the U8 order code in refundCode and
            // leaves both outid and autoid empty.
            outXml = string.Format(
            @"<?xml version='1.0' encoding='utf-8'?> 
                                        <ufinterface roottag='o2o_refund' paginate='0' source='RM' billtype='' docid='' receiver='u8' codeexchanged='' exportneedexch='' version='2.0' family='电商订单中心' sender='{0}' proc='Add' from_account='lsfx' accesss_token='{1}'> 
                                            <o2o_refund>
                                                <header>
                                                     <outid></outid>
                                                     <autoid></autoid>
                                                     <refundCode>{2}</refundCode>
                                                </header>
                                            </o2o_refund>
                                        </ufinterface>", EscapeXml(accountCode), EscapeXml(Token), EscapeXml(U8ECOrderCode));
        }
        return outXml;
    }

    /// <summary>
    /// 转换结果串：后台返回结果解析转换为前台的格式  outxml-->inxml
    /// </summary>
    /// <param name="strInXml"></param>
    /// <param name="error"></param>
    /// <param name="errorText"></param>
    /// <returns></returns> 
    public string ParseResultXml(string strInXml, string queryXml, ref string error, ref string errorText)
    {
        DataSet resultSet = null;
        // A null DataSet makes the full overload skip its ReadXml step, so this call only
        // transforms and returns the XML.
        string result = ParseResultXml(strInXml, queryXml, ref error, ref errorText, ref resultSet);
        return result;
    }

    /// <summary>
    /// 转换结果串：后台返回结果解析转换为前台的格式  outxml-->inxml
    /// </summary>
    /// <param name="strInXml"></param>
    /// <param name="error"></param>
    /// <param name="errorText"></param>
    /// <returns></returns>
    public string ParseResultXml(string strInXml, string queryXml, ref string error, ref string errorText, ref DataSet resultSet)
    {
        XsltArgumentList args = null;
        Hashtable Xsl_ht_param = new Hashtable();
        XmlDocument xmldoc;
        UFIDA.Retail.DataExchange.ServerConfig config = UFIDA.Retail.DataExchange.ServerConfig.GetConfigObject();
        // The stylesheet path is built from the configured install directory, giving
        // <InstallDir>\bin\U8SCM\SCM2RM_ECOrder.xslt. It also serves as the cache key in
        // htXsltStyle.
        String xsltFile = System.IO.Path.Combine(config.InstallDir, string.Concat("bin\\U8SCM\\", "SCM2RM_ECOrder.xslt"));

        string AccountID = XmlHelper.GetQueryFieldValue(queryXml, Fields.AccountID);
        string StoreID = XmlHelper.GetQueryFieldValue(queryXml, Fields.ExchangeID);
        string StoreDefineID = XmlHelper.GetQueryFieldValue(queryXml, Fields.fchrStoreDefineID);//传过来RM自定义的门店标识

        XslExtObjectForSCM xslObjSend = new XslExtObjectForSCM();

        string resultxml = null;
        try
        {
            // If the ExchangeID is an organization id, the query returns only AccountID and
            // EAICode. Otherwise it returns every column of the matching store row from
            // vw_RM_StoreInfo, and each column becomes a stylesheet parameter.
            string sql = string.Format("IF EXISTS(SELECT 1 FROM Organization WITH(NOLOCK) WHERE fchrOrgID='{0}') "
                + "SELECT fchrOrgID AS AccountID,fchrOrgCode AS EAICode FROM Organization  WITH(NOLOCK) WHERE fchrOrgID='{0}' "
                + "ELSE  SELECT * FROM vw_RM_StoreInfo  WITH(NOLOCK) WHERE ExchangeID='{0}'", EscapeSql(StoreID));

            DataTable storeTable = SqlAccess.ExecuteDataTable(DatabaseUtility.GetBackConnectionString(), sql);
            // When the lookup does not return exactly one row, AccountID is pre-set to empty so
            // the copy loop skips it. With zero rows, reading Rows[0] throws and the outer catch
            // rethrows it as a parse error. With several rows, the other columns come from the
            // first row.
            if (storeTable.Rows.Count != 1 && !Xsl_ht_param.Contains("AccountID"))
                Xsl_ht_param.Add("AccountID", "");
            foreach (DataColumn c in storeTable.Columns)
            {
                string columnName = c.ColumnName;
                if (!Xsl_ht_param.Contains(columnName))
                {
                    Xsl_ht_param.Add(columnName, storeTable.Rows[0][c]);
                }
            }

            MemoryStream ms = null;
            XslCompiledTransform trans = null;
            if (Xsl_ht_param != null)
            {
                args = new XsltArgumentList();
                foreach (string key in Xsl_ht_param.Keys)
                    args.AddParam(key, "", Xsl_ht_param[key].ToString());
            }
            // The extension object is bound to the back-end connection and exposed to the
            // stylesheet under the urn:selsaro_retail_2_u8scm namespace. The finally block always
            // releases it, whether the transform succeeds or fails.
            xslObjSend.Init(DatabaseUtility.GetBackConnectionString());
            if (xslObjSend != null)
                args.AddExtensionObject("urn:selsaro_retail_2_u8scm", xslObjSend);

            try
            {
                // The lock covers only the lookup and first compile, so two threads cannot both
                // compile and Add the same path. Later calls reuse the cached XslCompiledTransform
                // without holding the lock while transforming.
                lock (O2OU8Handler.htXsltStyle.SyncRoot)
                {
                    if (O2OU8Handler.htXsltStyle.ContainsKey(xsltFile))
                        trans = O2OU8Handler.htXsltStyle[xsltFile] as XslCompiledTransform;
                    else
                    {
                        trans = new XslCompiledTransform();
                        // Both flags enable document() and embedded script in the stylesheet. The
                        // loader resolver is null, so no external resolver is supplied for
                        // imports.
                        XsltSettings setting = new XsltSettings(true, true);
                        trans.Load(xsltFile, setting, null);//修改Load XSL文件的方式，提高并发性能，需 .n4.0
                        O2OU8Handler.htXsltStyle.Add(xsltFile, trans);
                    }
                }
                ms = new MemoryStream();
                xmldoc = new XmlDocument();
                // Clearing the resolver stops LoadXml from fetching external DTDs or entities
                // referenced by the back-end response.
                xmldoc.XmlResolver = null;
                xmldoc.LoadXml(strInXml);
                if (BackSystemHelper.DataLogger != null)
                {
                    BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.OutSide, LogStatus.FoundRule, "在线查询电商订单转换前的数据", strInXml);
                }
                // The transform writes into a memory stream that is rewound to position 0. The
                // stream is then reparsed, so the returned text is the normalized InnerXml of the
                // output rather than the raw bytes.
                trans.Transform(xmldoc, args, ms);
                xmldoc = null;
                ms.Seek(0, SeekOrigin.Begin);
            }
            catch (Exception vXslExp)
            {
                throw (vXslExp);
            }

            xmldoc = new XmlDocument();
            xmldoc.Load(ms);
            ms.Close();
            resultxml = xmldoc.InnerXml;
            if (BackSystemHelper.DataLogger != null)
            {
                BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.OutSide, LogStatus.CreateOutPutXml, "在线查询电商订单转换后的数据", resultxml);
            }
            // The rows are appended to the caller's DataSet through ReadXml. An existing DataSet
            // with tables may merge or clash with the transformed schema.
            if (resultSet != null)
            {
                //将转换之后的数据转存到DataSet中
                resultSet.ReadXml(new StringReader(resultxml));
            }
        }
        catch (Exception exception)
        {
            // Every failure, including SQL, stylesheet loading and malformed XML, is wrapped with
            // the same prefix and the original kept as the inner exception. The error and
            // errorText ref values are never set by this method.
            throw new Exception("解析后台返回数据错误:" + exception.Message, exception);
        }
        finally
        {
            xslObjSend.Release();
        }
        return resultxml;
    }

    /// <summary>
    /// 转换结果串：后台返回结果解析转换为前台的格式  outxml-->inxml
    /// </summary>
    /// <param name="strInXml"></param>
    /// <param name="error"></param>
    /// <param name="errorText"></param>
    /// <returns></returns>
    private string TransForU8(System.Data.DataSet ds, string queryXml, ref String error, ref String errorText)
    {
        XsltArgumentList args = null;
        Hashtable Xsl_ht_param = new Hashtable();
        XmlDocument xmldoc;
        UFIDA.Retail.DataExchange.ServerConfig config = UFIDA.Retail.DataExchange.ServerConfig.GetConfigObject();
        // Shipping and returns go the other way from queries, using RM2SCM_ECOrder.xslt, which has
        // its own entry in the shared cache.
        String xsltFile = System.IO.Path.Combine(config.InstallDir, string.Concat("bin\\U8SCM\\", "RM2SCM_ECOrder.xslt"));

        string AccountID = XmlHelper.GetQueryFieldValue(queryXml, Fields.AccountID);
        string StoreID = XmlHelper.GetQueryFieldValue(queryXml, Fields.ExchangeID);
        string StoreDefineID = XmlHelper.GetQueryFieldValue(queryXml, Fields.fchrStoreDefineID);//传过来RM自定义的门店标识

        string strInXml = string.Empty;

        XslExtObjectForSCM xslObjSend = new XslExtObjectForSCM();

        string resultxml = null;
        try
        {
            string sql = string.Format("IF EXISTS(SELECT 1 FROM Organization WITH(NOLOCK) WHERE fchrOrgID='{0}') "
             + "SELECT fchrOrgID AS AccountID,fchrOrgCode AS EAICode FROM Organization  WITH(NOLOCK) WHERE fchrOrgID='{0}' "
             + "ELSE  SELECT * FROM vw_RM_StoreInfo  WITH(NOLOCK) WHERE ExchangeID='{0}'", EscapeSql(StoreID));
            // The store query assigned just above is always replaced here. DRP requests get a
            // fixed AccountID value and the U8 EAI code of the organization; all others repeat the
            // organization-or-store lookup by ExchangeID.
            if (IsDRPRequest)
            {
                sql = string.Format("SELECT 'AAAAAAAA-AAAA-AAAA-AAAA-AAAAAAAAAAAA' AS AccountID,fchrU8EAICode AS EAICode FROM Organization  WITH(NOLOCK) WHERE fchrOrgID='{0}'", EscapeSql(AccountID));
            }
            else
            {
                sql = string.Format("IF EXISTS(SELECT 1 FROM Organization WITH(NOLOCK) WHERE fchrOrgID='{0}') "
                  + "SELECT fchrOrgID AS AccountID,fchrOrgCode AS EAICode FROM Organization  WITH(NOLOCK) WHERE fchrOrgID='{0}' "
                  + "ELSE  SELECT * FROM vw_RM_StoreInfo  WITH(NOLOCK) WHERE ExchangeID='{0}'", EscapeSql(StoreID));
            }
            DataTable storeTable = SqlAccess.ExecuteDataTable(DatabaseUtility.GetBackConnectionString(), sql);
            if (storeTable.Rows.Count != 1 && !Xsl_ht_param.Contains("AccountID"))
                Xsl_ht_param.Add("AccountID", "");
            foreach (DataColumn c in storeTable.Columns)
            {
                string columnName = c.ColumnName;
                if (!Xsl_ht_param.Contains(columnName))
                {
                    Xsl_ht_param.Add(columnName, storeTable.Rows[0][c]);
                }
            }

            MemoryStream ms = null;
            XslCompiledTransform trans = null;
            if (Xsl_ht_param != null)
            {
                args = new XsltArgumentList();
                foreach (string key in Xsl_ht_param.Keys)
                    args.AddParam(key, "", Xsl_ht_param[key].ToString());
            }
            xslObjSend.Init(DatabaseUtility.GetBackConnectionString());
            if (xslObjSend != null)
                args.AddExtensionObject("urn:selsaro_retail_2_u8scm", xslObjSend);

            try
            {
                lock (O2OU8Handler.htXsltStyle.SyncRoot)
                {
                    if (O2OU8Handler.htXsltStyle.ContainsKey(xsltFile))
                        trans = O2OU8Handler.htXsltStyle[xsltFile] as XslCompiledTransform;
                    else
                    {
                        trans = new XslCompiledTransform();
                        XsltSettings setting = new XsltSettings(true, true);
                        trans.Load(xsltFile, setting, null);//修改Load XSL文件的方式，提高并发性能，需 .n4.0
                        O2OU8Handler.htXsltStyle.Add(xsltFile, trans);
                    }
                }
                // The stylesheet input is the DataSet's own XML serialization, so its table and
                // column names must match what RM2SCM_ECOrder.xslt expects.
                strInXml = ds.GetXml();
                ms = new MemoryStream();
                xmldoc = new XmlDocument();
                xmldoc.LoadXml(strInXml);
                if (BackSystemHelper.DataLogger != null)
                {
                    BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.OutSide, LogStatus.FoundRule, "在线调用电商订单发货的数据", strInXml);
                }
                trans.Transform(xmldoc, args, ms);
                xmldoc = null;
                ms.Seek(0, SeekOrigin.Begin);
            }
            catch (Exception vXslExp)
            {
                throw (vXslExp);
            }

            // As in ParseResultXml, the output is reparsed. It must therefore be well-formed XML
            // with a single root, or Load throws and the outer catch rethrows.
            xmldoc = new XmlDocument();
            xmldoc.Load(ms);
            ms.Close();
            resultxml = xmldoc.InnerXml;
            if (BackSystemHelper.DataLogger != null)
            {
                BackSystemHelper.DataLogger.AddDataItemLog(LogDirection.OutSide, LogStatus.CreateOutPutXml, "在线调用电商订单发货后返回的数据", resultxml);
            }
        }
        catch (Exception exception)
        {
            throw new Exception("解析后台返回数据错误:" + exception.Message, exception);
        }
        finally
        {
            xslObjSend.Release();
        }
        return resultxml;
    }

    /// <summary>
    /// 通过后台取得EIB服务器名
    /// </summary>
    /// <returns></returns>
    public string GetServiceIP()
    {
        // The EAI server name is read from the connparam row with this fixed id. GetResultFromBack
        // and GetResultFromBackUE both treat an empty result as a configuration error.
        string sql = "select value from connparam where id='8C6729EA-B9BF-42B6-AB28-35851B3648D4' and name='ServerName'"; //查询服务器name值
        return DatabaseUtility.ExecuteScalar(sql, false);
    }

    /// <summary>
    /// 通过后台取得易联服务器名
    /// </summary>
    /// <returns></returns>
    public string GetUEIP()
    {
        // Unlike GetServiceIP, this matches by name only, so any connparam row named UEServerName
        // can supply the U-member address.
        string sql = "select value from connparam where name='UEServerName'"; //查询服务器name值
        return DatabaseUtility.ExecuteScalar(sql, false);
    }

    /// <summary>
    /// 通过后台取得Einvoice服务器名
    /// </summary>
    /// <returns></returns>
    public static string GetEinvoiceIP()
    {
        // TOP 1 picks one row when several share the name; without ORDER BY, which one is returned
        // is not fixed.
        string sql = "select top 1 value from connparam where name='EinvoiceServerName'"; //查询服务器name值
        return DatabaseUtility.ExecuteScalar(sql, false);
    }

    /// <summary>
    /// 提交并获取HTTP服务器回应消息
    /// </summary>
    /// <param name="serviceUrl">服务器URL</param>
    /// <param name="strXml">请求XML</param>
    /// <param name="strError">错误</param>
    /// <returns>回应消息</returns>
    protected string PostToServer(String serviceUrl, String inXml, ref String strError)
    {
        String resulXml = String.Empty;
        strError = String.Empty;
        Stream dataStream = null;
        try
        {
            //设置连接数为Int32的最大值：2147483647 
            ServicePointManager.DefaultConnectionLimit = Int32.MaxValue;
            // The connection limit set just above changes the process-wide default for every later
            // HTTP connection, not only this request. The body is sent as UTF-8 with a text/xml
            // content type.
            HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(serviceUrl);
            request.KeepAlive = true;
            request.Method = "POST";
            request.ContentType = "text/xml";
            // The timeout is in milliseconds: 600000 ms is 10 minutes for the request and its
            // response.
            request.Timeout = 600000;
            Stream requestStream = request.GetRequestStream();
            byte[] btBodys = System.Text.Encoding.UTF8.GetBytes(inXml);
            requestStream.Write(btBodys, 0, btBodys.Length);
            requestStream.Close();
            WebResponse response = request.GetResponse();
            dataStream = response.GetResponseStream();
            StreamReader sr = new StreamReader(dataStream);
            resulXml = sr.ReadToEnd();
            // An empty body is reported as an error, but the empty string is still returned.
            // Callers must check strError rather than the result.
            if (String.IsNullOrEmpty(resulXml))
            {
                strError = ("服务器返回空信息");
            }
            dataStream.Close();
            sr.Close();
            if (request != null)
            {
                request.Abort();
            }
            if (response != null)
            {
                response.Close();
            }
        }
        catch (Exception exc)
        {
            if (exc is WebException)
            {
                // Network failures get a fixed header and a \a control character in front of the
                // message. Other exceptions pass their message through unchanged, and the result
                // stays empty.
                strError = ("网络错误消息头\a" + exc.Message);
            }
            else
            {
                strError = (exc.Message);
            }
        }
        finally
        {
            // The response stream may already be closed on the success path. This close covers
            // exceptions thrown after the stream was obtained.
            if (dataStream != null)
            {
                dataStream.Close();
            }
        }

        return resulXml;
    }

    /// <summary>
    /// 取得后台结果（EIB服务）
    /// </summary>
    /// <param name="queryXml"></param>
    /// <param name="error"></param>
    /// <param name="errorText"></param>
    /// <returns></returns>
    public string GetResultFromBack(string queryXml, ref String error, ref String errorText)
    {
        //取到U8服务器名
        string serviceIP = GetServiceIP();
        // Each failure path sets errorText to the plain message and error to its base64 Error
        // wrapper, then returns null. Callers test error, not the return value.
        if (string.IsNullOrEmpty(serviceIP))
        {
            errorText = "无法取得后台系统服务器地址，请检查配置！";
            Tracer.WriteLine(errorText);
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }

        // The reachability check runs before the URL is built, so an unreachable server never
        // reaches PostToServer.
        if (!BackSystemHelper.IsBackSystemOnLine(serviceIP))
        {
            errorText = "系统无法正常访问后台系统服务器，请确保网络连接正常！";
            Tracer.WriteLine("U8服务地址" + serviceIP);
            Tracer.WriteLine(errorText);
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }

        string serviceUrl = string.Format("{0}/U8eai/import.asp", serviceIP);
        if (!serviceUrl.StartsWith("http://"))
            serviceUrl = "http://" + serviceUrl;
        Tracer.WriteLine("U8服务地址" + serviceUrl);
        Tracer.WriteLine(queryXml);
        // The token is added only when the root lacks one; see GetAutherXml. The request is traced
        // before this call, so the trace shows the XML without any added token.
        queryXml = GetAutherXml(queryXml);
        //用post方法提交，利于上传信息大小方便设置
        string resultXml = PostToServer(serviceUrl, queryXml, ref error);
        if (!string.IsNullOrEmpty(error))
        {
            errorText = error;
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }

        // A transport-level success can still carry a business error in the EAI reply. This check
        // fills error from the reply, in the current language, while the reply text is still
        // returned.
        EAIHelper.CheckResultFromEAI(resultXml, ref error,languageType);

        Tracer.WriteLine(resultXml);
        return resultXml;
    }

    public string GetAutherXml(string strxml)
    {
        System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
        doc.LoadXml(strxml);
        System.Xml.XmlElement node_head = doc.DocumentElement;//获取根节点
        // GetAttribute returns an empty string for a missing attribute, so a root without
        // accesss_token falls into this branch.
        if (node_head.GetAttribute("accesss_token") == null || node_head.GetAttribute("accesss_token") == "")
        {
            string token = U8BackSystemAgent.getU8Token();
            doc.DocumentElement.SetAttribute("from_account", "lsfx");
            doc.DocumentElement.SetAttribute("accesss_token", token);
            // The rewritten document is returned through OuterXml, which may differ in formatting
            // from the input. When a token is already present, the original string is returned
            // untouched.
            return doc.OuterXml;
        }
        else
        {
            return strxml;
        }
    }

    //2015-02-16 易联微信对接
    public string GetResultFromBackUE(string queryXml, ref String error, ref String errorcode, ref String errorText)
    {
        //取到U8服务器名
        string serviceIP = GetServiceIP();
        if (string.IsNullOrEmpty(serviceIP))
        {
            errorText = "无法取得后台系统服务器地址，请检查配置！";
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }

        if (!BackSystemHelper.IsBackSystemOnLine(serviceIP))
        {
            errorText = "系统无法正常访问后台系统服务器，请确保网络连接正常！";
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }

        string serviceUrl = string.Format("{0}/U8eai/import.asp", serviceIP);
        if (!serviceUrl.StartsWith("http://"))
            serviceUrl = "http://" + serviceUrl;
        Tracer.WriteLine("U8服务地址" + serviceUrl);
        Tracer.WriteLine(queryXml);
        //用post方法提交，利于上传信息大小方便设置
        string resultXml = PostToServer(serviceUrl, queryXml, ref error);
        if (!string.IsNullOrEmpty(error))
        {
            errorText = error;
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errorText)) + "</Error></WebSeriveResult>";
            return null;
        }

        // Same flow as GetResultFromBack, except the request is posted without GetAutherXml and
        // the reply is checked with the UE rules. The UE check can also report a separate error
        // code.
        EAIHelper.CheckResultFromUE(resultXml, ref error, ref errorcode,languageType);

        Tracer.WriteLine(resultXml);
        return resultXml;
    }

    //2015-02-16 易联微信对接
    public string GetResultFromBackByUE(string methodType, string methodURL, string data, string access_token, string Secret, ref string error)
    {
        error = ""; //清空错误信息
        string resultStr = "";
        TaldaVelSet yi_set = new TaldaVelSet();
        //取到U会员服务器名
        string serviceIP = GetUEIP();

        // The U-member address comes from UEServerName, not from the EAI server. With no value
        // configured, the call fails before any network use.
        if (string.IsNullOrEmpty(serviceIP))
        {
            error = "没有预置U会员服务器地址!";
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(error)) + "</Error></WebSeriveResult>";
            return "";

        }
        try//如果前台访问超时，则抛出异常
        {
            serviceIP = serviceIP + methodURL + "?access_token=" + access_token;
            resultStr = yi_set.UEPostToServer(serviceIP, data, Secret, ref error);
            Tracer.WriteLine("易联返回字符串：" + resultStr);
            if (!string.IsNullOrEmpty(error))
            {
                error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(error)) + "</Error></WebSeriveResult>";
                return "";
            }
            if (string.IsNullOrEmpty(resultStr))//如果服务器返过来的字符串为空
            {
                error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes("U会员返回空值！请稍后再试！")) + "</Error></WebSeriveResult>";
                return "";
            }
            // The reply is JSON. Wrapping it as {"root": ...} gives Json.NET a single property to
            // use as the XML root, so the flag, errormsg and data fields become child elements of
            // root.
            resultStr = "{\"root\":" + resultStr + "}"; //在头和尾分别加上root节点
            XmlDocument xmldoc = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(resultStr);//将Json字符串转化为XmlDocument对象
            if (xmldoc != null)
            {
                // A reply without a flag field makes SelectSingleNode return null. The resulting
                // exception is caught below and returned as a wrapped error.
                string flag = xmldoc.DocumentElement.SelectSingleNode("flag").InnerText;//状态
                if (flag != "1")//返回状态不为成功
                {
                    //取到错误原因
                    error = xmldoc.DocumentElement.SelectSingleNode("errormsg").InnerText;
                    // Flag "2" is replaced by a fixed "nothing found" message, so the server's
                    // errormsg is discarded. Any other non-"1" flag passes errormsg through.
                    if (flag == "2")//返回状态为空
                    {
                        error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes("找不到符合条件的信息！")) + "</Error></WebSeriveResult>";//后台的要求
                    }
                    else
                    {
                        error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(error)) + "</Error></WebSeriveResult>";
                    }

                    return "";
                }
                // Only method type 1 replies carry an encrypted data field. It is DES-decrypted
                // and rewrapped as {"data": ...}. Other successful replies fall through and return
                // the root-wrapped JSON built above.
                if (methodType == "1" && xmldoc.DocumentElement.SelectSingleNode("data") != null)//接口码为1的才需要解密
                {
                    resultStr = xmldoc.DocumentElement.SelectSingleNode("data").InnerText;
                    resultStr = DESUECryptoServiceHelper.Decrypt(resultStr);
                    resultStr = "{\"data\":" + resultStr + "}";
                    return resultStr;
                }
            }
        }

        catch (Exception exp)
        {
            error = exp.Message;
            error = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(error)) + "</Error></WebSeriveResult>";
            return "";
        }
        return resultStr;
    }




    /// <summary>
    /// Reads filters written as MyFilter elements with Field and Value attributes and returns the
    /// Value of the first element whose Field matches exactly, case included. For &lt;MyFilter
    /// Field='fintType' Value='1'/&gt;, "fintType" gives "1"; no match gives null.
    /// </summary>
    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.XmlResolver = null;
        xmlDoc.LoadXml(queryXml);
        XmlNodeList nodeList = xmlDoc.GetElementsByTagName("MyFilter");

        foreach (XmlNode node in nodeList)
        {
            // An element without a Field attribute, or a matching one without Value, throws a
            // NullReferenceException here.
            if (node.Attributes["Field"].Value == filedName)
            {
                return node.Attributes["Value"].Value;
            }
        }

        return null;
    }

    /// <summary>
    /// Doubles single quotes so the value stays inside a single-quoted T-SQL literal, for example
    /// O'Brien becomes O''Brien. Null is returned as null, which string.Format inserts as an empty
    /// string.
    /// </summary>
    private static string EscapeSql(string value)
    {
        return value == null ? null : value.Replace("'", "''");
    }

    /// <summary>
    /// SecurityElement.Escape replaces &lt;, &gt;, &amp;, " and ' with entities, so a'b becomes
    /// a&amp;apos;b inside the single-quoted attributes of the request templates. Null passes
    /// through as null.
    /// </summary>
    private static string EscapeXml(string value)
    {
        return value == null ? null : SecurityElement.Escape(value);
    }
}
