/*
 * Serves electronic-invoice requests. GetResult decrypts the incoming filter XML, reads its
 * MyFilter fields, gets an access token and a client id for the account, and dispatches on
 * fintType to the upload, return or status call. Tokens and client ids are cached in the
 * EinvoiceTokenInfo table: getToken and getClientID insert an empty row when none exists, and the
 * fetch methods later update that row, so the read must run before the update. Each remote call
 * posts to a URL built from O2OU8Handler.GetEinvoiceIP, a method name and client_id. It then wraps
 * the JSON reply as {"root": ...} and converts it to XML to read code and msg.
 */
using Newtonsoft.Json;
using System;
using System.Linq;
using System.Text;
using System.Xml;
using UFIDA.Retail.Utility;
using UFIDA.U8.RM.Lib.Business.U8RM_TaldaVel;

/// <summary>
///EinvoiceHandler 的摘要说明
///电子发票接口
/// </summary>
public class EinvoiceHandler : WebServiceHandlerBase
{
    public EinvoiceHandler()
    {
    }

    /// <summary>
    /// Every failure path returns a WebSeriveResult element whose Error text is the message
    /// Base64-encoded from UTF-8, so callers must decode it. Success returns an empty
    /// WebSeriveResult element.
    /// </summary>
    public override string GetResult(string queryXml)
    {
        string reXml = "";
        string error = "";
        string strInxml;
        // Decryption and the three field lookups run outside the try block, so an exception from
        // them propagates to the caller instead of becoming an Error element.
        strInxml = DESCryptoServiceHelper.Decrypt(queryXml);
        string fintType = GetQueryFieldValue(strInxml, "fintType");
        string language = GetQueryFieldValue(strInxml, "Language");
        string accountID = GetQueryFieldValue(strInxml, "AccountID");
        if (string.IsNullOrEmpty(language))
        {
            language = "zh-CN";
        }
        try
        {
            Tracer.WriteLine("开票 accountID ：" + accountID);
            // A token stored earlier today is reused; otherwise a new one is fetched, and error is
            // set if the token service reports a failure.
            string strtoken = getTokenbyU8(accountID, ref error);
            Tracer.WriteLine("开票 strtoken ：" + MaskSecret(strtoken));
            // getTokenbyU8 clears error itself, so a non-empty value here came from the token
            // fetch. An empty token with an empty error is not treated as a failure and is passed
            // on.
            if (error != "")
            {
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(error)) + "</Error></WebSeriveResult>";
            }
            // The client id is read from the cache table and fetched remotely only when empty; it
            // is appended to every endpoint URL as client_id.
            string strclientID = getClientIDbyU8(accountID);
            // Only the strings "0", "1" and "2" are handled. Any other fintType, including a
            // missing one (null), skips every branch, and the method returns the empty reXml
            // string rather than a WebSeriveResult element.
            if (fintType == "0")//上传
            {
                Tracer.WriteLine("上传开票信息 ：" + strInxml);
                Einvoiceupload(strInxml, strtoken, strclientID, accountID, ref error);
                if (!string.IsNullOrEmpty(error))
                {
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(error)) + "</Error></WebSeriveResult>";
                }
                return "<WebSeriveResult></WebSeriveResult>";
            }
            else if (fintType == "1")//退货开票信息
            {
                Tracer.WriteLine("开票退货 ：" + strInxml);
                Einvoiceback(strInxml, strtoken, strclientID, accountID, ref error);
                if (!string.IsNullOrEmpty(error))
                {
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(error)) + "</Error></WebSeriveResult>";
                }
                return "<WebSeriveResult></WebSeriveResult>";
            }
            else if (fintType == "2")//开票信息状态
            {
                Tracer.WriteLine("开票状态 ：" + strInxml);
                // The status call takes no accountID because it never refreshes the token.
                Einvoicedownstatus(strInxml, strtoken, strclientID, ref error);
                if (!string.IsNullOrEmpty(error))
                {
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(error)) + "</Error></WebSeriveResult>";
                }
                return "<WebSeriveResult></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {

            // Only the message is logged; the same message goes back Base64-encoded so the caller
            // sees the failure.
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
        return reXml;
    }

    /// <summary>
    /// 上传开票信息
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <param name="strtoken"></param>
    /// <param name="error"></param>
    public void Einvoiceupload(string queryDecryptXml, string strtoken, string strclientID, string accountID, ref string error)
    {
        // error is cleared first so a value left by the caller never survives. Afterwards it holds
        // whatever EinvoicePostToServer set, or the msg of a reply whose code is not 0000.
        error = "";
        string methodName = VIPPointHandler.getUEmethod("einvoiceupload");
        string url = O2OU8Handler.GetEinvoiceIP();
        // With base B, method M and client id C, the URL is B + M + "?client_id=" + C. No
        // separator is added between base and method, so any slash must already be part of one of
        // them.
        url = url + methodName + "?" + "client_id=" + strclientID;
        string inxml = "";
        inxml = UpeinvoiceXml(queryDecryptXml);
        Tracer.WriteLine("上传开票信息inxml ：" + inxml);
        EinvoiceInferface myGatewate = new EinvoiceInferface();
        string result = myGatewate.EinvoicePostToServer(url, inxml, strtoken, ref error);
        // The reply is wrapped in a single root property because JsonConvert.DeserializeXmlNode
        // without a root name needs one top-level property to become the document element.
        result = "{\"root\":" + result + "}";
        Tracer.WriteLine("上传开票信息返回 ：" + result);
        XmlDocument xmlDoc = JsonConvert.DeserializeXmlNode(result);
        if (xmlDoc != null)
        {
            // The reply must carry code, and msg on failure, directly under the root; "0000" is
            // the only code treated as success.
            string strId = xmlDoc.DocumentElement.SelectSingleNode("code").InnerText;
            if (strId != "0000")
            {
                error = xmlDoc.DocumentElement.SelectSingleNode("msg").InnerText;

                // Only a message containing the case-sensitive words Token or Signature triggers a
                // refresh. A new token is fetched and the same body is posted once more. A second
                // failure leaves that reply's msg in error, with no further retry.
                if (error.IndexOf("Token") >= 0 || error.IndexOf("Signature") >= 0)
                {
                    Tracer.WriteLine("重新获取Token ：");
                    error = "";
                    // getETokenValue also saves the new token for later requests. If the fetch
                    // fails, the post below still runs with an empty token.
                    strtoken = getETokenValue(accountID, ref error);     //获取电子发票Token
                    result = myGatewate.EinvoicePostToServer(url, inxml, strtoken, ref error);
                    result = "{\"root\":" + result + "}";
                    xmlDoc = JsonConvert.DeserializeXmlNode(result);
                    if (xmlDoc != null)
                    {
                        strId = xmlDoc.DocumentElement.SelectSingleNode("code").InnerText;
                        if (strId != "0000")
                        {
                            error = xmlDoc.DocumentElement.SelectSingleNode("msg").InnerText;
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// 开票信息退货
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <param name="strtoken"></param>
    /// <param name="error"></param>
    public void Einvoiceback(string queryDecryptXml, string strtoken, string strclientID, string accountID, ref string error)
    {
        // Same flow as Einvoiceupload, including the single token-refresh retry, but against the
        // einvoicereturned method and with a body that carries only the retail voucher id.
        error = "";
        string methodName = VIPPointHandler.getUEmethod("einvoicereturned");//4.2.	发票退回接口 einvoicereturned
        string url = O2OU8Handler.GetEinvoiceIP();
        url = url + methodName + "?" + "client_id=" + strclientID;
        string inxml = "";
        inxml = backeinvoiceXml(queryDecryptXml);
        Tracer.WriteLine("退货开票信息1 ：" + inxml);
        EinvoiceInferface myGatewate = new EinvoiceInferface();
        string result = myGatewate.EinvoicePostToServer(url, inxml, strtoken, ref error);
        result = "{\"root\":" + result + "}";
        Tracer.WriteLine("退货开票信息返回 ：" + result);
        XmlDocument xmlDoc = JsonConvert.DeserializeXmlNode(result);
        if (xmlDoc != null)
        {
            string strId = xmlDoc.DocumentElement.SelectSingleNode("code").InnerText;
            if (strId != "0000")
            {
                error = xmlDoc.DocumentElement.SelectSingleNode("msg").InnerText;
                if (error.IndexOf("Token") >= 0 || error.IndexOf("Signature") >= 0)
                {
                    Tracer.WriteLine("重新获取Token ：");
                    error = "";
                    strtoken = getETokenValue(accountID, ref error);     //获取电子发票Token
                    result = myGatewate.EinvoicePostToServer(url, inxml, strtoken, ref error);
                    result = "{\"root\":" + result + "}";
                    xmlDoc = JsonConvert.DeserializeXmlNode(result);
                    if (xmlDoc != null)
                    {
                        strId = xmlDoc.DocumentElement.SelectSingleNode("code").InnerText;
                        if (strId != "0000")
                        {
                            error = xmlDoc.DocumentElement.SelectSingleNode("msg").InnerText;
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// 查询开票信息状态
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <param name="strtoken"></param>
    /// <param name="error"></param>
    public void Einvoicedownstatus(string queryDecryptXml, string strtoken, string strclientID, ref string error)
    {
        // Unlike upload and return, a token error reply here is passed back as it is, with no
        // refresh and retry.
        error = "";
        string methodName = VIPPointHandler.getUEmethod("einvoicedownstatus");
        string url = O2OU8Handler.GetEinvoiceIP();
        url = url + methodName + "?" + "client_id=" + strclientID;
        // The timestamp counts seconds from 1970-01-01 08:00 to today's local midnight, so every
        // call on the same day sends the same value. Example: on 1970-01-02 the difference is 16
        // hours, giving 57600.
        DateTime BaseTime = new DateTime(1970, 01, 01, 8, 0, 0);
        DateTime dbsj = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 00, 00, 00);
        int timestamp = Convert.ToInt32((dbsj - BaseTime).TotalSeconds);
        string inxml = "timestamp=" + timestamp;
        Tracer.WriteLine("开票信息状态1 ：" + inxml);
        EinvoiceInferface myGatewate = new EinvoiceInferface();
        // The body is a plain timestamp=... pair, not JSON. Only the reply's code and msg are
        // checked, and no status data is handed back to GetResult.
        string result = myGatewate.EinvoicePostToServer(url, inxml, strtoken, ref error);
        result = "{\"root\":" + result + "}";
        Tracer.WriteLine("开票信息状态返回 ：" + result);
        XmlDocument xmlDoc = JsonConvert.DeserializeXmlNode(result);
        if (xmlDoc != null)
        {
            string strId = xmlDoc.DocumentElement.SelectSingleNode("code").InnerText;
            if (strId != "0000")
            {
                error = xmlDoc.DocumentElement.SelectSingleNode("msg").InnerText;
            }
        }
    }

    /// <summary>
    /// 解析uxml中key字段
    /// </summary>
    /// <param name="queryXml">uxml字符串</param>
    /// <returns>key字段值</returns>
    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        // Searches every MyFilter element at any depth and returns the Value attribute of the
        // first one whose Field equals filedName exactly (case-sensitive). Returns null when none
        // matches, and GetResult relies on that to default Language. Example: <MyFilter
        // Field="fintType" Value="0"/> gives "0".
        XmlDocument doc = new XmlDocument();
        doc.LoadXml(queryXml);
        XmlNodeList nodeList = doc.GetElementsByTagName("MyFilter");
        foreach (XmlNode node in nodeList)
        {
            if (node.Attributes["Field"].Value == filedName)
            {
                return node.Attributes["Value"].Value;
            }
        }

        return null;
    }

    /// <summary>
    ///开票信息退货
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    public string backeinvoiceXml(string queryDecryptXml)
    {
        // Looks for a MyFilter with Field fchrRetailVouchID directly under each Filter element. If
        // several Filters carry one, the last wins; with none, the body is just "GUID=". Example:
        // Value abc gives GUID=abc.
        string xmlPost = "";
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(queryDecryptXml);
        string strBillNos = "";
        XmlNodeList nodeList1 = xmlDoc.GetElementsByTagName("Filter");
        foreach (XmlNode nodeList in nodeList1)
        {
            XmlNode node = nodeList.SelectSingleNode("MyFilter[@Field='fchrRetailVouchID']");
            if (node != null)
            {
                strBillNos = node.Attributes["Value"].Value;
            }
        }
        xmlPost = "GUID=" + strBillNos;
        return xmlPost;
    }

    /// <summary>
    /// 上传开票信息
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    public string UpeinvoiceXml(string queryDecryptXml)
    {
        // Builds the upload body. Field values come from MyFilter children of Filter elements and
        // seller details from the database. The result is requestdatas= followed by a one-element
        // JSON array.
        string xmlPost = "";
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(queryDecryptXml);

        string cInvCode = "";//存货编码
        string cSalerTaxRegNo = "";      //开票单位税号
        string cSalerName = "";//开票单位名称
        string cSalerBankName = "";//开票单位开户行
        string cSalerAddrPhone = "";  //开票单位地址电话
        string fchrBillNos = "";//单据号
        string cinvname = "";//税号名称
        string ctaxrate = "";     //税收分类编码
        string skr = "";//收款人
        string jshj = "";//金额
        string hjje = "";//合计金额         
        string hjse = "";   //合计税额         
        string bz = "";//备注
        string fdtmInvalidDate = "";//冲票时间
        string fdtmDate = "";//开票时间
        string LSDBH = "";//零售单号
        string CDWCODE = "";
        string fchrStoreDefineID = "";
        // FPLX stays "1" unless the request supplies its own FPLX filter.
        string FPLX = "1";//默认普票             
        XmlNodeList nodeQ = xmlDoc.GetElementsByTagName("Filter");
        Tracer.WriteLine("开票信息UpeinvoiceXml ：");
        // Each field is looked up in every Filter element. A later Filter overrides an earlier
        // one, and a field found nowhere keeps its initial value.
        foreach (XmlNode node in nodeQ)
        {
            XmlNode newNode = node.SelectSingleNode("MyFilter[@Field='AccountID']");
            if (newNode != null)
            {
                string accountID = newNode.Attributes["Value"].Value;
            }
            newNode = node.SelectSingleNode("MyFilter[@Field='fchrStoreDefineID']");
            if (newNode != null)
            {
                fchrStoreDefineID = newNode.Attributes["Value"].Value;
            }
            newNode = node.SelectSingleNode("MyFilter[@Field='fchrRetailVouchID']");
            if (newNode != null)
            {
                fchrBillNos = newNode.Attributes["Value"].Value;
            }
            newNode = node.SelectSingleNode("MyFilter[@Field='fchrCode']");
            if (newNode != null)
            {
                LSDBH = newNode.Attributes["Value"].Value;
            }
            newNode = node.SelectSingleNode("MyFilter[@Field='FPLX']");
            if (newNode != null)
            {
                FPLX = newNode.Attributes["Value"].Value;
            }
            newNode = node.SelectSingleNode("MyFilter[@Field='fdtmDate']");
            if (newNode != null)
            {
                fdtmDate = newNode.Attributes["Value"].Value;
            }
            newNode = node.SelectSingleNode("MyFilter[@Field='fdtmInvalidDate']");
            if (newNode != null)
            {
                fdtmInvalidDate = newNode.Attributes["Value"].Value;
            }
            newNode = node.SelectSingleNode("MyFilter[@Field='SKR']");
            if (newNode != null)
            {
                skr = newNode.Attributes["Value"].Value;
            }
            newNode = node.SelectSingleNode("MyFilter[@Field='JSHJ']");
            if (newNode != null)
            {
                jshj = newNode.Attributes["Value"].Value;
            }
            newNode = node.SelectSingleNode("MyFilter[@Field='HJJE']");
            if (newNode != null)
            {
                hjje = newNode.Attributes["Value"].Value;
            }
            newNode = node.SelectSingleNode("MyFilter[@Field='HJSE']");
            if (newNode != null)
            {
                hjse = newNode.Attributes["Value"].Value;
            }
            newNode = node.SelectSingleNode("MyFilter[@Field='BZ']");
            if (newNode != null)
            {
                bz = newNode.Attributes["Value"].Value;
            }
            // Content comes from the element's inner text, not a Value attribute. It is inserted
            // into the items array unescaped, so it must already be a comma-separated list of JSON
            // values.
            newNode = node.SelectSingleNode("MyFilter[@Field='Content']");
            if (newNode != null)
            {
                 cInvCode = newNode.InnerText;
            }
        }
        // Seller tax number, name, bank, address/phone, org code and customer code come from the
        // invoice organization linked to the store.
        string sql = " select e.fchrU8Code,e.cSalerTaxRegNo,e.cSalerName,e.cSalerBankName,e.cSalerAddrPhone,c.fchrCustomer" +
                    " from StoreDefine sd with(nolock) inner join customer c with(nolock) on c.fchrCustomerID=sd.fchrCusomerID" +
                    " inner join EinvoiceOrg e with(nolock) on sd.fchrEinvoiceOrgID=e.fchrEinvoiceOrgID where sd.fchrStoreDefineID='" + SqlText(fchrStoreDefineID) + "'";
        System.Data.DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        string m_orizon = "";
        // With no matching store row, these values stay empty and are still sent. Only the first
        // row is read if the joins return several.
        if (ds != null && ds.Tables[0].Rows.Count > 0)
        {
            cSalerTaxRegNo = ds.Tables[0].Rows[0]["cSalerTaxRegNo"].ToString();
            cSalerName = ds.Tables[0].Rows[0]["cSalerName"].ToString();
            cSalerBankName = ds.Tables[0].Rows[0]["cSalerBankName"].ToString();
            cSalerAddrPhone = ds.Tables[0].Rows[0]["cSalerAddrPhone"].ToString();
            m_orizon = ds.Tables[0].Rows[0]["fchrU8Code"].ToString();
            CDWCODE = ds.Tables[0].Rows[0]["fchrCustomer"].ToString();
        }
        Tracer.WriteLine("开票信息UpeinvoiceXml1 ：");
        // The request serial is "L", then the current tick count expressed in milliseconds with
        // the decimal point removed, then the first three characters of a new GUID. Example:
        // 1234567.8 ms gives L12345678 followed by three GUID characters.
        TimeSpan ts = new TimeSpan(DateTime.Now.Ticks);
        string seco;
        string strDateTimeKey;
        string FPQQLSH;
        string actionStr;
        seco = ts.TotalMilliseconds.ToString();
        seco = seco.Replace(".", "");
        strDateTimeKey = "L" + seco;
        FPQQLSH = strDateTimeKey + Guid.NewGuid().ToString().Substring(0, 3);
        actionStr = "[ {";
        // JsonText quotes and escapes each value, so the hand-built JSON stays well formed
        // whatever a field contains.
        actionStr = actionStr + "\"FPQQLSH\" : " + JsonText(FPQQLSH) + ",";
        actionStr = actionStr + "\"XSF_NSRSBH\" : " + JsonText(cSalerTaxRegNo) + ",";
        actionStr = actionStr + "\"XSF_MC\" : " + JsonText(cSalerName) + ",";
        actionStr = actionStr + "\"XSF_DZDH\" : " + JsonText(cSalerAddrPhone) + ",";
        actionStr = actionStr + "\"XSF_YHZH\" : " + JsonText(cSalerBankName) + ",";
        actionStr = actionStr + "\"ORGCODE\" : " + JsonText(m_orizon) + ",";
        // The buyer fields, KPR and FHR are always sent empty, and BMB_BBH is fixed at "10.0".
        actionStr += "\"GMF_NSRSBH\" : \"\",";
        actionStr += "\"GMF_MC\" : \"\",";
        actionStr += "\"GMF_DZDH\" : \"\",";
        actionStr += "\"GMF_YHZH\" : \"\",";
        actionStr = actionStr + "\"GUID\":" + JsonText(fchrBillNos) + ",";
        actionStr = actionStr + "\"DJRQ\":" + JsonText(fdtmDate) + ",";
        actionStr = actionStr + "\"LSDBH\":" + JsonText(LSDBH) + ",";
        actionStr = actionStr + "\"CDWCODE\":" + JsonText(CDWCODE) + ",";
        actionStr = actionStr + "\"KPJZRQ\":" + JsonText(fdtmInvalidDate) + ",";
        actionStr += "\"KPR\" : \"\",";
        actionStr = actionStr + "\"SKR\" : " + JsonText(skr) + ",";
        actionStr += "\"FHR\" : \"\",";
        actionStr = actionStr + "\"JSHJ\" : " + JsonText(jshj) + ",";
        actionStr = actionStr + "\"BZ\" : " + JsonText(bz) + ",";
        actionStr += "\"BMB_BBH\" : \"10.0\",";
        actionStr = actionStr + "\"FPLX\" : " + JsonText(FPLX) + ",";
        // The closing brackets complete the single object and the outer array opened in actionStr.
        xmlPost = "requestdatas=" + actionStr + "\"items\" :[" + cInvCode + "]}]";
        return xmlPost;
    }

    #region 获取 & 更新 clientID
    public string getClientIDbyU8(string accountID)
    {
        // The org code is looked up before the cache check, so this query runs even when a cached
        // client id is returned.
        string orgCode = GetOrgCode(accountID);
        string value = getClientID(accountID);
        // Only an empty cached value triggers the remote lookup. A non-empty one is returned
        // without any age check, unlike the token.
        if (value == "")
        {
            string u8Token = U8BackSystemAgent.getU8Token();
            StringBuilder str = new StringBuilder();
            // The request is an XML envelope carrying a SQL statement for the remote side,
            // addressed by org code and authenticated with the token from
            // U8BackSystemAgent.getU8Token.
            str.AppendFormat("<?xml version='1.0' encoding='gb2312'?>" +
                    "<ufinterface sender='{0}' receiver='u8' roottag='SQLEXE'  proc='Stock' source='RM' codeexchanged='n' from_account='lsfx' accesss_token='{1}'>",
                    orgCode, u8Token);
            str.AppendFormat("<sql value=\"select cValue as fchrValue from TI_AccInformation where cName='cGroupCloudClientID' ");
            str.Append(" \"/></ufinterface>");
            U8BackSystemAgent myU8BackSystemAgent = new U8BackSystemAgent();
            string url = myU8BackSystemAgent.GetServiceUrl();
            string result = myU8BackSystemAgent.Query(url, str.ToString());

            System.Data.DataSet ds = myU8BackSystemAgent.GetEinvoiceSchemaDataSet(result);
            if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
            {
                value = ds.Tables[0].Rows[0]["fchrValue"].ToString();
                // This update relies on getClientID having already inserted the row for this
                // account. If the remote query returns no row, the empty value is returned and the
                // next request tries again.
                string strSQl = " update EinvoiceTokenInfo set fchrValue='" + SqlText(value) + "',fdtmLastModifyTime=getdate()  where fchrAccountID='" + SqlText(accountID) + "' and fchrCode= 'cGroupCloudClientID'";
                DatabaseUtility.RunNonQuery(strSQl);
            }
        }
        return value;
    }

    public string getClientID(string accountID)
    {
        // The insert-if-missing and the select run as one batch. A first call creates a row with
        // an empty fchrValue and returns "", which tells getClientIDbyU8 to fetch remotely.
        string sql = " if not exists(select 1 from EinvoiceTokenInfo where fchrCode= 'cGroupCloudClientID' AND fchrAccountID='" + SqlText(accountID) + "') ";
        sql = sql + " insert into EinvoiceTokenInfo select NEWID(),'','cGroupCloudClientID','U8ClientID',GETDATE() ,'" + SqlText(accountID) + "'";
        sql = sql + " select fchrValue  from EinvoiceTokenInfo where fchrCode= 'cGroupCloudClientID' AND fchrAccountID='" + SqlText(accountID) + "' ";

        System.Data.DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables[0].Rows.Count > 0)
        {
            return ds.Tables[0].Rows[0]["fchrValue"].ToString();
        }
        return "";
    }
    #endregion

    #region 获取 & 更新 Token

    public string getTokenbyU8(string accountID, ref string error)
    {
        // getToken returns "" both when no token is stored and when the stored one was saved on an
        // earlier day.
        string value = getToken(accountID);
        error = "";
        if (value == "")
        {
            // The eInvoicedef setting is refreshed only on this path, that is when the token cache
            // misses, and before the new token is requested.
            geteInvoicedefbyU8(accountID);          //与U8取发票与存货关系
            Tracer.WriteLine("geteInvoicedefbyU8" + accountID);
            value = getETokenValue(accountID, ref error);     //获取电子发票Token
            Tracer.WriteLine("getETokenValue" + MaskSecret(value));
        }

        return value;
    }
    /// <summary>
    /// 从云服务获取Token
    /// </summary>
    /// <returns></returns>
    private string getETokenValue(string accountID, ref string error)
    {
        string orgCode = GetOrgCode(accountID);
        Tracer.WriteLine("getETokenValue  orgCode：" + orgCode);
        // value is still empty here and goes in as the second argument of U8EinvoiceToServer. The
        // account travels in the form data as strAcc, with an empty sDataXml.
        string value = "";
        U8BackSystemAgent myU8BackSystemAgent = new U8BackSystemAgent();
        string url = myU8BackSystemAgent.GetEinvoiceTokenUrl();
        Tracer.WriteLine("getETokenValue  url：" + url);
        string data = "strAcc=" + orgCode + "&sDataXml=";
        Tracer.WriteLine("getETokenValue  data：" + data);
        string strReturn = myU8BackSystemAgent.U8EinvoiceToServer(url, value, data, ref error);
        Tracer.WriteLine("getETokenValue  strReturn：" + MaskSecret(strReturn));
        if (strReturn == null || strReturn == "")
        {
            return "";//获取失败
        }
        // The reply carries escaped markup; replacing &lt; and &gt; turns it back into XML before
        // parsing. Other entities are left unchanged.
        strReturn = strReturn.Replace("&lt;", "<");
        strReturn = strReturn.Replace("&gt;", ">");
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(strReturn);
        // Expected shape: document element, then its first child, then that node's first child
        // item. The item's first child is the code, and its second child is the token on 0000 or
        // the error message otherwise.
        System.Xml.XmlNode rootnode = xmlDoc.DocumentElement.ChildNodes[0];
        System.Xml.XmlNode item = null;
        System.Xml.XmlNode cValue = null;
        System.Xml.XmlNode cMes = null;
        if (rootnode != null)
        {
            item = rootnode.ChildNodes[0];
            if (item != null)
            {
                cValue = item.ChildNodes[0];
                string strValue = cValue.InnerText;
                if (strValue == "0000")
                {
                    cMes = item.ChildNodes[1];
                    value = cMes.InnerText;
                }
                else {
                    cMes = item.ChildNodes[1];
                    error = cMes.InnerText;
                }
            }
        }
        // Only a non-empty token is saved. Saving also resets fdtmLastModifyTime, so getToken
        // treats the token as valid for the rest of today.
        if (value != "")
        {
            string strSQl = "update EinvoiceTokenInfo set fchrValue='" + SqlText(value) + "',fdtmLastModifyTime=getdate() where fchrAccountID='" + SqlText(accountID) + "' and fchrCode= 'eInvoicetoken'";
            DatabaseUtility.RunNonQuery(strSQl);
        }
        return value;
    }

    public string getToken(string accountID)
    {
        string sql = " if not exists(select 1 from EinvoiceTokenInfo where fchrCode= 'eInvoicetoken' AND fchrAccountID='" + SqlText(accountID) + "') ";
        sql = sql + " insert into EinvoiceTokenInfo select NEWID(),'','eInvoicetoken','电子发票token',GETDATE() ,'" + SqlText(accountID) + "'";
        // Besides the value, the batch returns the day difference between now and the last update.
        sql = sql + " select fchrValue, datediff(day,getdate(),fdtmLastModifyTime) as Invalidate  from EinvoiceTokenInfo where fchrCode= 'eInvoicetoken' AND fchrAccountID='" + SqlText(accountID) + "' ";

        System.Data.DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables[0].Rows.Count > 0)
        {
            if (ds.Tables[0].Rows[0]["fchrValue"].ToString() == "")
            {
                return "";
            }
            // datediff(day, getdate(), fdtmLastModifyTime) counts calendar-day boundaries, so the
            // token is reused only when it was stored on today's date. A token stored yesterday at
            // 23:59 gives -1 and forces a refresh; one stored today at 00:01 gives 0.
            if (ds.Tables[0].Rows[0]["Invalidate"].ToString() == "0")
            {
                return ds.Tables[0].Rows[0]["fchrValue"].ToString();
            }
        }
        return "";
    }

    /// <summary>
    /// 从u8获取电子发票定义
    /// </summary>
    /// <returns></returns>
    public string geteInvoicedefbyU8(string accountID)
    {
        //查询连锁云商品编码
        string orgCode = GetOrgCode(accountID);
        string value = "";
        string u8Token = U8BackSystemAgent.getU8Token();
        StringBuilder str = new StringBuilder();
        str.AppendFormat("<?xml version='1.0' encoding='gb2312'?>" +
                "<ufinterface sender='{0}' receiver='u8' roottag='SQLEXE'  proc='Stock' source='RM' codeexchanged='n' from_account='lsfx' accesss_token='{1}'>",
                orgCode, u8Token);
        // The remote query reads the mapping whose cRelationValue is SPBM, and only the first row
        // is used.
        str.AppendFormat("<sql value=\"select cName as fchrValue from TI_ComparisonRelation where cRelationValue='SPBM' ");
        str.Append(" \"/></ufinterface>");
        U8BackSystemAgent myU8BackSystemAgent = new U8BackSystemAgent();
        string url = myU8BackSystemAgent.GetServiceUrl();
        string result = myU8BackSystemAgent.Query(url, str.ToString());

        System.Data.DataSet ds = myU8BackSystemAgent.GetEinvoiceSchemaDataSet(result);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            value = ds.Tables[0].Rows[0]["fchrValue"].ToString();
            // If the name contains cinvdefine, its first ten characters are dropped and
            // fchrItemCDef is prefixed, so cinvdefine5 becomes fchrItemCDef5. Other names are
            // stored unchanged.
            if (value.IndexOf("cinvdefine") >= 0)
            {
                int len = "cinvdefine".Length;
                value = value.Substring(len, value.Length - len);
                value = "fchrItemCDef" + value;
            }
            // The where clause skips the write when the setting already holds this value, so
            // fdtmLastModifyTime changes only on a real change. No row is created if the account
            // has no eInvoicedef setting.
            string strSQl = " update setting set fchrValue='" + SqlText(value) + "',fdtmLastModifyTime=getdate() where fchrValue<>'" + SqlText(value) + "' and fchrAccountID='" + SqlText(accountID) + "' and fchrParamterCode= 'eInvoicedef'";
            DatabaseUtility.RunNonQuery(strSQl);
        }
        return value;
    }
    #endregion
    private string GetOrgCode(string orgID)
    {
        // The parameter holds an account id; the result is whatever ExecuteScalar yields for the
        // matching Organization row.
        string sql = string.Format("SELECT fchrOrgCode FROM Organization WHERE fchrAccountID='{0}'", SqlText(orgID));
        string orgCode = DatabaseUtility.ExecuteScalar(sql);
        return orgCode;
    }

    private static string SqlText(string value)
    {
        // Doubling single quotes keeps a value inside a quoted SQL literal, so a'b becomes a''b.
        // null stays null and concatenates as empty text.
        return value == null ? null : value.Replace("'", "''");
    }

    private static string JsonText(string value)
    {
        // Example: a"b becomes "a\"b" including the surrounding quotes, and null becomes "".
        return JsonConvert.ToString(value ?? "");
    }

    private static string MaskSecret(string value)
    {
        // Trace output shows *** instead of token text. null or empty values are returned
        // unchanged, so a missing token stays visible in the log.
        return string.IsNullOrEmpty(value) ? value : "***";
    }
}
