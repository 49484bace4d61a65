/*
 * Answers web-service calls about pickup vouchers. GetResult decrypts the request, works out an
 * action name and sends it either to a read-only lookup (QueryChangeNo) or to a status change
 * (UsedChangeNo). The action comes from the root element's MethodID attribute when the decrypted
 * text starts with "<Root". Otherwise it comes from the fintType MyFilter entry, and on that path
 * the Language entry is also read into the languageType field, which UsedChangeNo later copies
 * into every Param it builds. Errors reported by these methods come back as a WebSeriveResult
 * element whose Error child holds the message as Base64 of its UTF-8 bytes.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Security;
using UFIDA.Retail.Utility;
using System.Xml;
using U860RM_Public;

public class ChangeNoHandler : WebServiceHandlerBase
{
    /// <summary>
    /// Set by QueryChangeNo to the lookup result. Its first table is validated, and then the whole
    /// DataSet is encoded as the reply.
    /// </summary>
    private DataSet dsChangeNo;
    private U8RM_LanguageLib.GetMessage getms = new U8RM_LanguageLib.GetMessage();
    /// <summary>
    /// Starts as zh-CN and is overwritten only on the MyFilter path in GetResult. If that request
    /// has no Language entry, GetQueryFieldValue returns null and null is stored here.
    /// </summary>
    private string languageType = "zh-CN";
    public ChangeNoHandler()
        : base()
    {
    }

    #region 重写基类的抽象函数
    /// <summary>
    /// 有webService接口使用的处理函数
    /// </summary>
    /// <param name="strQueryXml">web接口传送到服务器的Xml字符串</param>
    /// <returns>返回Web接口需要的Xml字符串</returns>
    public override string GetResult(string strQueryXml)
    {
        string actionName = "";
        string Result = "";
        // All later steps parse queryXml, so the request must decrypt to well-formed XML. This
        // line sits outside the try block, so an exception here is not turned into an Error reply
        // by the catch below.
        string queryXml = UFIDA.Retail.Utility.DESCryptoServiceHelper.Decrypt(strQueryXml);
        // Any other decrypted text skips this block and relies on the fintType MyFilter entry
        // instead.
        if (queryXml.StartsWith("<Root"))
        {
            XmlDocument xmlTemp = new XmlDocument();
            xmlTemp.LoadXml(queryXml);
            XmlAttribute xmlAttributeName = xmlTemp.DocumentElement.Attributes["MethodID"];
            if (xmlAttributeName != null)
            {
                actionName = xmlAttributeName.Value;
            }
            xmlTemp = null;
        }
        // Also taken when a Root element has no MethodID or an empty one. Requests that name their
        // action through MethodID never reach the Language read, so languageType keeps its
        // previous value.
        if (string.IsNullOrEmpty(actionName))
        {
            actionName = GetQueryFieldValue(queryXml, "fintType");
            languageType = GetQueryFieldValue(queryXml, "Language");
        }


        try
        {
            #region 查询提货券
            //查询 
            if (actionName == "Query")
            {
                Result = QueryChangeNo(queryXml);
                return Result;
            }
            #endregion

            #region  使用提货券
            //使用
            // A sale paid by the voucher (LQXS) uses it, its return (LQTH) frees it again.
            if (actionName == "Used" || actionName == "LQXS")
            {
                Result = UsedChangeNo(queryXml);
                return Result;
            }
            #endregion

            #region  对提货券回款
            // 取消
            if (actionName == "UnUsed" || actionName == "LQTH")
            {
                // The action name itself is not passed on here. Each Filter's fintType value is
                // what gets forwarded in its Param element.
                Result = UsedChangeNo(queryXml);
                return Result;
            }
            #endregion
            // A null or unrecognised action, compared case-sensitively, gives an empty string
            // rather than an Error element.
            return "";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            // Base64 keeps any characters in the message from breaking the surrounding XML.
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }
    #endregion

    #region 各个私有的实现函数

    /// <summary>
    /// 查询提货券
    /// </summary>
    /// <param name="strQueryXml"></param>
    /// <returns></returns>
    private string QueryChangeNo(string strQueryXml)
    {
        Tracer.WriteLine("QueryChangeNo字符串：" + strQueryXml);
        string strResult = "";
        string strMessage = "";
        string strStoreDefineID = "";
        string strUsedDate = "";
        string strChangeNo = "";

        // Each of these is null when its MyFilter entry is absent. Convert.ToDateTime on a null
        // string gives DateTime.MinValue, so a missing use date makes the start-date check below
        // report the voucher as not yet effective.
        strStoreDefineID = GetQueryFieldValue(strQueryXml, "fchrStoreDefineID");
        strUsedDate = GetQueryFieldValue(strQueryXml, "fdtmUsedDate");
        strChangeNo = GetQueryFieldValue(strQueryXml, "fchrChangeNo");
        try
        {
            // The account is looked up from the store first, so the voucher number only matches
            // within that store's account. For an unknown store, @fchrAccountID stays NULL,
            // nothing matches, and the not-exist error follows. The first SELECT only assigns the
            // variable, so the joined query is the batch's first result set. The left joins give
            // one row per group the voucher belongs to, or one row with NULL group columns if it
            // has none.
            string sql = String.Format(@" DECLARE  @fchrAccountID VARCHAR(50)
                                    SELECT @fchrAccountID = fchrAccountID FROM StoreDefine WITH(NOLOCK) WHERE fchrStoreDefineID ='{0}'
                                    SELECT DISTINCT CNG.fchrGroupID,CG.fchrGroupCode,CG.fchrGroupName, CN.fdtmStartDate, 
                                    CN.fdtmEndDate, CN.fintState, CN.fbitStop,CN.flotPrice,CN.fchrItemID 
                                    FROM ChangeNo CN WITH(NOLOCK) 
                                    LEFT OUTER JOIN ChangeNoGroup CNG WITH(NOLOCK) ON CNG.fchrChangeNoID = CN.fchrChangeNoID 
                                    LEFT OUTER JOIN ChangeGroup CG WITH(NOLOCK) ON CG.fchrGroupID = CNG.fchrGroupID  
                                    WHERE CN.fchrAccountID = @fchrAccountID AND CN.fchrChangeNo = '{1}'", EscapeSqlValue(strStoreDefineID), EscapeSqlValue(strChangeNo));

            dsChangeNo = DatabaseUtility.ExecuteDataSet(sql);
            if (dsChangeNo != null)
            {
                DataTable dtQueryTable = dsChangeNo.Tables[0];
                //检查是否查询到数据，没有则返回空数据集
                if (dtQueryTable.Rows.Count == 0)
                {//("该提货券不存在！")                    
                    strMessage = "该提货券不存在！";
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
                // Only the first row is checked, and the checks run in a fixed order where the
                // first failure wins. For example, a voucher that is both stopped and not yet
                // effective reports "not effective".
                DataRow dr = dtQueryTable.Rows[0];
                if (dr["fchrGroupID"].ToString().Trim() == "")
                {//（该提货券未分配提货方案）
                    strMessage = "该提货券未分配提货方案！";
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
                // Compare greater than zero means the start date is later than the use date, so a
                // start date equal to the use date passes.
                if (DateTime.Compare(Convert.ToDateTime(dr["fdtmStartDate"]), Convert.ToDateTime(strUsedDate)) > 0)
                {//（该提货券未生效！）
                    strMessage = "该提货券未生效！";
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
                // A DBNull end date turns into an empty string, which means no expiry and skips
                // this check. A use date one day after the end date fails it.
                if (dr["fdtmEndDate"].ToString().Trim() != "" && DateTime.Compare(Convert.ToDateTime(strUsedDate), Convert.ToDateTime(dr["fdtmEndDate"])) > 0)
                {//（该提货券已过期！）                    
                    strMessage = "该提货券已过期！";
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
                // Only state 0 passes; any other value is reported as reclaimed.
                if (Convert.ToInt32(dr["fintState"]) != 0)
                {//（该提货券已回收！）                    
                    strMessage = "该提货券已回收！";
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
                if (Convert.ToBoolean(dr["fbitStop"]))
                {//（该提货券已停用！）                    
                    strMessage = "该提货券已停用！";
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
                // On success the reply is the encoded DataSet with all its rows, not wrapped in
                // WebSeriveResult.
                strResult = NetworkUtility.EncodeDataSet(dsChangeNo);
                Tracer.WriteLine("QueryChangeNo返回字符串：" + strResult);
                return strResult;
            }
            else
            {
                // strMessage is still empty here, so a null DataSet always reports the
                // no-matching-scheme message.
                if (string.IsNullOrEmpty(strMessage))
                {//不存在对应的提货方案
                    strMessage = "不存在对应的提货方案";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    private static string EscapeSqlValue(string value)
    {
        // Doubling single quotes keeps a value inside its '…' literal in the built SQL. A null
        // passes through, and String.Format writes it as empty.
        return value == null ? null : value.Replace("'", "''");
    }

    /// <summary>
    /// 使用提货券
    /// </summary>
    /// <param name="strQueryXml"></param>
    /// <returns></returns>
    private string UsedChangeNo(string strQueryXml)
    {
        Tracer.WriteLine("UsedChangeNo字符串：" + strQueryXml);
        string strReturnString = "";
        string backConnectString = null;
        string strXml = "";
        backConnectString = DatabaseUtility.GetBackConnectionString();
        strXml = "<Data>";

        // Each Filter element becomes one Param, so one call can change several vouchers; with no
        // Filter the component receives an empty Data element. Each Filter's OuterXml is parsed
        // again on its own, so only its own MyFilter children are searched.
        foreach (XmlNode nodeFilter in GetXmlNodeList(strQueryXml, "Filter"))
        {
            string fintType = GetQueryFieldValue(nodeFilter.OuterXml, "fintType");
            string fdtmUsedDate = GetQueryFieldValue(nodeFilter.OuterXml, "fdtmUsedDate");
            string fchrStoreDefineID = GetQueryFieldValue(nodeFilter.OuterXml, "fchrStoreDefineID");
            string fchrInOutVouchID = GetQueryFieldValue(nodeFilter.OuterXml, "fchrInOutVouchID");
            string fchrCode = GetQueryFieldValue(nodeFilter.OuterXml, "fchrCode");
            string fchrGroupID = GetQueryFieldValue(nodeFilter.OuterXml, "fchrGroupID");
            string fchrChangeNo = GetQueryFieldValue(nodeFilter.OuterXml, "fchrChangeNo");
            // Escaping is required because the values sit inside single-quoted attributes; for
            // example, a ' in a code becomes &apos;. Null fields stay null through Escape and are
            // written as empty attributes.
            strXml += string.Format("<Param fintType='{0}' fdtmUsedDate='{1}' fchrStoreDefineID='{2}' fchrInOutVouchID='{3}' fchrCode='{4}' fchrGroupID='{5}' fchrChangeNo='{6}' Language='{7}'/>", SecurityElement.Escape(fintType), SecurityElement.Escape(fdtmUsedDate), SecurityElement.Escape(fchrStoreDefineID), SecurityElement.Escape(fchrInOutVouchID), SecurityElement.Escape(fchrCode), SecurityElement.Escape(fchrGroupID), SecurityElement.Escape(fchrChangeNo), SecurityElement.Escape(languageType));
        }

        strXml = strXml + "</Data>";

        U860RM_Public.U860RM_Public.ClsChangeNo CN = new U860RM_Public.U860RM_Public.ClsChangeNo();
        object returnstrXml = "";
        object objResult = "";
        // Both ref arguments start as empty strings, so ToString yields an empty string if the
        // component leaves them unchanged.
        CN.SetChangeNoUseStatus(backConnectString, strXml, ref returnstrXml, ref objResult);
        // Any non-empty objResult counts as failure, even if returnstrXml was filled as well.
        if (objResult.ToString() != "")
        {
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(objResult.ToString())) + "</Error></WebSeriveResult>";
        }
        else
        {
            // Unlike the query reply, the payload here is Base64 of the component's XML placed
            // directly inside WebSeriveResult.
            strReturnString = Convert.ToBase64String(Encoding.UTF8.GetBytes(returnstrXml.ToString()));
            Tracer.WriteLine("UsedChangeNo返回字符串：" + returnstrXml.ToString());
            return "<WebSeriveResult>" + strReturnString + "</WebSeriveResult>";
        }
    }



    #region 用于获取XML文本某个字段的值
    /// <summary>
    /// Returns the Value of the first MyFilter element at any depth whose Field equals the name
    /// exactly, or null if none does. A MyFilter with no Field attribute, or a matching one with no
    /// Value, throws NullReferenceException. The text is parsed again on every call.
    /// </summary>
    private string GetQueryFieldValue(string strQueryXml, string strFiledName)
    {
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(strQueryXml);
        XmlNodeList nodeList = xmlDoc.GetElementsByTagName("MyFilter");
        foreach (XmlNode nodeFilter in nodeList)
        {
            if (nodeFilter.Attributes["Field"].Value == strFiledName)
            {
                return nodeFilter.Attributes["Value"].Value;
            }
        }
        return null;
    }
    #endregion

    #region 获取Xml文本中指定节点数据
    /// <summary>
    /// 返回XML中包含strListTag名字的节点列表
    /// </summary>
    /// <param name="strQueryXml">Xml文档</param>
    /// <param name="strListTag">列表的名称</param>
    /// <returns></returns>
    private XmlNodeList GetXmlNodeList(string strQueryXml, string strListTag)
    {
        // Matches elements with this tag at any depth, in document order.
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(strQueryXml);
        XmlNodeList retList = xmlDoc.GetElementsByTagName(strListTag);
        return retList;
    }
    #endregion

    #endregion
}
