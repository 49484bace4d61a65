/*
 * Handles stored-value cards for stores linked to a remote membership service. It reads local SQL
 * Server tables, builds requests to that service and turns its replies into DataSets. DealMethodUE
 * is the central dispatcher: the operation code selects which fields are read from the caller's
 * MyFilter XML. It writes them into a JSON payload, encrypts it with DESUECryptoServiceHelper and
 * sends it through O2OU8Handler. Connect type "3" wraps the payload in a ufinterface XML envelope;
 * other types call a named interface directly with a brand token from GetUEAuth. The
 * getStoreCardInfo* and getCardRecordInfo methods decode the reply the same way, and the remaining
 * methods read or update the storedcard, StoredCardRecord and vipconsumer tables.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml;
using UFIDA.U8.RM.Lib.Business.U8RM_TaldaVel;
using UFIDA.Retail.Utility;
using Newtonsoft.Json;
using System.Web.Script.Serialization;


/// <summary>
/// StoredCardHandlerUE 
/// </summary>
public class StoredCardHandlerUE
{
    public StoredCardHandlerUE()
    {
    }

    /// <summary>
    /// Returns the EAI code of the first organization flagged fbitUseUE=1. The U8 EAI code is used
    /// when its support system is drp280 or drp860 (compared in lower case), and the organization
    /// code otherwise. Returns an empty string when no such organization exists.
    /// </summary>
    public string GetEAICode()
    {
        string fchrEAICode = "";
        string sql = "";
        // TOP 1 without ORDER BY, so if several organizations are flagged, which one is used
        // depends on the server.
        sql = "  SELECT top 1 fchrOrgCode,fchrU8EAICode,fchrSupportSystem FROM dbo.Organization WITH(NOLOCK) WHERE fbitUseUE=1  ";
        DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            if (ds.Tables[0].Rows[0]["fchrSupportSystem"].ToString().ToLower() == "drp280" || ds.Tables[0].Rows[0]["fchrSupportSystem"].ToString().ToLower() == "drp860")
            {
                fchrEAICode = ds.Tables[0].Rows[0]["fchrU8EAICode"].ToString();
            }
            else
            {
                fchrEAICode = ds.Tables[0].Rows[0]["fchrOrgCode"].ToString();
            }
        }
        return fchrEAICode;
    }

    /// <summary>
    /// Runs one T-SQL batch that always selects a single value. It gives "2" when the UEServer user
    /// parameter is '1' and at least one TaldaVelTokenInfo row exists. Otherwise it gives "1",
    /// including when the parameter row is missing, because the variable then stays NULL and fails
    /// the comparison. The empty initial value is returned only if the query yields no table.
    /// </summary>
    public string CheckOpenTaldaVel()
    {
        string fchrEAICode = "";
        string sql = " declare @fchrValue varchar(1)";
        sql += "  SELECT @fchrValue=fchrValue FROM U8DRP_EntData..sys_UserPara WITH(NOLOCK) WHERE fchrItem = 'UEServer' ";
        sql += " if @fchrValue='1' ";
        sql += "  begin  ";
        sql += "     if exists (select top 1 fchrID from TaldaVelTokenInfo with(nolock) )  ";
        sql += "    begin  ";
        sql += "       select '2' as fchrValue     ";
        sql += "    end  ";
        sql += "    else ";
        sql += "    begin  ";
        sql += "        select  '1' as fchrValue ";
        sql += "    end  ";
        sql += " end ";
        sql += " else begin select  '1' as fchrValue end  ";
        DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            fchrEAICode = ds.Tables[0].Rows[0]["fchrValue"].ToString();
        }
        return fchrEAICode;
    }



    /// <summary>
    /// Sends one stored-card operation to the remote service and returns its raw reply.
    /// UEConnectType "1" returns an empty string before anything is read. "2" sends the encrypted
    /// JSON to interfaceName with the brand token. "3" embeds it under an apiname inside a
    /// ufinterface XML envelope. finttype picks the operation: 0 query, 1 recharge, 2 consume, 4
    /// record query, 5 stop/unstop, 6 change card, 8 write-off, 9 check password, 10 change
    /// password, 22 bind, 23 scan code. Errors come back through the ref parameters.
    /// </summary>
    public string DealMethodUE(string UEConnectType, string finttype, string queryDecryptXml, string fchrStoredCode, string filterwhere, ref string error, ref string errorcode)
    {
        if (UEConnectType == "1")
        {
            return "";
        }
        O2OU8Handler o2ohandler = new O2OU8Handler();
        error = "";
        string code = "";
        string result = "";
        string queryXml = "";
        string fchrSender = "";
        string fchrStoreDefineID = "";
        string fchrStoreCode = "";
        string fchrStoreName = "";
        string fchrOperator = "";
        string fchrItem = "";
        string fchrConsumerCode = "";
        string fchrConsumerName = "";
        string fchrConsumerPhone = "";
        string fchrNewCardCode = "";
        string fchrGatheringVouchDetailID = "";
        string fchrMemo = "";
        string flotDisAmount = "";
        string flotAmount = "";
        string fchrMaker = "";
        string flotRealAmount = "";
        string fchrPassword = "";
        string fdtmTime = "";
        XmlNodeList nodeCode = null;
        string fintType = "";
        TaldaVelTokInfo taldaVelAPIToken = null;
        System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
        doc.XmlResolver = null;
        // Sent to the service as "validbyonline". It stays "1" unless the store's
        // StoredCardConsumeNeedPwd setting is "1", in which case it becomes "0".
        string fchrEAICode = "1";
        System.Text.UTF8Encoding uCode = new System.Text.UTF8Encoding();
        byte[] bCode = null;
        string interfaceName = "";

        // Read before the operation branch because both the password setting and the
        // connect-type-2 token lookup need the store; recharge and consume later overwrite it from
        // each Filter node.
        fchrStoreDefineID = GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
        if (getStoredCardConsumeNeedPwd(fchrStoreDefineID) == "1")
        {
            fchrEAICode = "0";
        }
        // An empty card-code argument falls back to the fchrStoredCode filter field. For write-off
        // (8) the same argument is sent as the gathering detail id instead.
        if (fchrStoredCode == "")
        {
            fchrStoredCode = GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");
        }
        // Only connect type 2 needs a brand token. The store's brand is resolved inside GetUEAuth,
        // and any lookup error is returned to the caller as XML with a Base64 body.
        if ("2" == UEConnectType)
        {
            taldaVelAPIToken = GetUEAuth("", "", fchrStoreDefineID, ref error);
            if (!string.IsNullOrEmpty(error))
            {
                // The message is UTF-8 encoded and then Base64 encoded, so non-ASCII text survives
                // inside the XML element.
                error = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(error)) + "</Error></WebSeriveResult>";
                return "";
            }
        }

        // Query: a non-empty filterwhere is sent as the payload verbatim. Otherwise the JSON is
        // built from customer name, phone, password, card code and the query type.
        if (finttype == "0")
        {
            if (filterwhere == "")
            {
                fchrConsumerName = GetQueryFieldValue(queryDecryptXml, "fchrCustomerName");
                fchrConsumerPhone = GetQueryFieldValue(queryDecryptXml, "fchrCustomerPhone");
                fchrPassword = GetQueryFieldValue(queryDecryptXml, "fchrPassword");
                string sfintquerytype = GetQueryFieldValue(queryDecryptXml, "fchrType");
                // A missing or empty fchrType makes the request use type "2".
                if (sfintquerytype == null || sfintquerytype == "")
                {
                    sfintquerytype = "2";//默认明文
                }
                // With no name, phone or card code there is nothing to search by, so an empty
                // reply is returned without calling the service.
                if (string.IsNullOrEmpty(fchrConsumerName) && string.IsNullOrEmpty(fchrConsumerPhone) && string.IsNullOrEmpty(fchrStoredCode))
                {
                    return "";
                }
                // GetQueryFieldValue returns null for an absent field, so these are reset to empty
                // strings; JsonText would also map null to empty.
                if (fchrConsumerName == null)
                {
                    fchrConsumerName = "";
                }
                if (fchrConsumerPhone == null)
                {
                    fchrConsumerPhone = "";
                }
                if (fchrPassword == null)
                {
                    fchrPassword = "";
                }
                // Every value passes through JsonText, which escapes quotes and backslashes. A
                // name like a"b is written as a\"b and cannot end the JSON string early.
                queryXml = "{\"checkpwd\":\"" + JsonText(sfintquerytype) + "\",\"cname\":\"" + JsonText(fchrConsumerName) + "\",\"validbyonline\":\"" + JsonText(fchrEAICode) + "\",\"cphone\":\"" + JsonText(fchrConsumerPhone) + "\",\"pwd\":\"" + JsonText(fchrPassword) + "\",\"cardcode\":\"" + JsonText(fchrStoredCode) + "\"}";
            }
            else
            {
                queryXml = filterwhere;
            }
            // Encryption runs on the complete JSON text; for connect type 3 the encrypted text
            // then becomes the "parames" value of an outer JSON object.
            queryXml = DESUECryptoServiceHelper.Encrypt(queryXml);
            if (UEConnectType == "3")
            {
                queryXml = "{\"apiname\":\"taldavel.storage.storedcard.query\",\"parames\":\"" + queryXml + "\"} ";
            }
            else
            {
                interfaceName = TaldaVelInterFaceName.ylSCardquery;
            }

        }//查询储值卡
        else if (finttype == "1")
        {
            #region 储值卡充值
            // Recharge: the input holds one Filter element per card line. Each becomes one JSON
            // object in an array, so one call can recharge several cards.
            doc.LoadXml(queryDecryptXml);
            nodeCode = doc.GetElementsByTagName("Filter");
            queryXml = "[";
            foreach (XmlNode node in nodeCode)
            {
                fchrGatheringVouchDetailID = GetQueryFieldValueByName(node, "fchrGatheringVouchDetailID");
                fchrMemo = GetQueryFieldValueByName(node, "fchrMemo");
                flotRealAmount = GetQueryFieldValueByName(node, "flotRealAmount");
                flotAmount = GetQueryFieldValueByName(node, "flotAmount");
                fchrStoreDefineID = GetQueryFieldValueByName(node, "fchrStoreDefineID");
                fchrMaker = GetQueryFieldValueByName(node, "fchrMaker");
                fchrItem = GetQueryFieldValueByName(node, "fchrItem");
                // The timestamp is taken per line from the local clock and sent as "fdtmdate" in
                // yyyy-MM-dd HH:mm:ss form.
                DateTime dtNow = DateTime.Now;
                fdtmTime = dtNow.ToString("yyyy-MM-dd HH:mm:ss");
                fchrStoredCode = GetQueryFieldValueByName(node, "fchrStoredCode");
                // Store code/name and member code/name/phone are looked up locally for each line.
                // Both helpers reset their outputs first, so a line with no match sends empty
                // values, not the previous line's.
                getStoreInfo(fchrStoreDefineID, ref fchrStoreCode, ref fchrStoreName);
                #region 取储值卡的会员信息
                getVIPinfo(fchrStoredCode, ref fchrConsumerCode, ref fchrConsumerName, ref fchrConsumerPhone);
                #endregion
                queryXml = queryXml + "{\"storecode\":\"" + JsonText(fchrStoreCode) + "\",\"storename\":\"" + JsonText(fchrStoreName) + "\",\"amount\":\"" + JsonText(flotAmount) + "\",\"coperator\":\"" + JsonText(fchrMaker) + "\",\"gatherdetailid\":\"" + JsonText(fchrGatheringVouchDetailID) + "\",\"cmemo\":\"" + JsonText(fchrMemo) + "\",\"realamount\":\"" + JsonText(flotRealAmount) + "\",\"fchritem\":\"" + JsonText(fchrItem) + "\",\"ccode\":\"" + JsonText(fchrConsumerCode) + "\",\"cname\":\"" + JsonText(fchrConsumerName) + "\",\"fdtmdate\":\"" + JsonText(fdtmTime) + "\",\"cphone\":\"" + JsonText(fchrConsumerPhone) + "\",\"cardcode\":\"" + JsonText(fchrStoredCode) + "\"},";
            }
            // Removes the comma after the last object before the closing bracket is added; for two
            // lines the text ends "...},{...}]".
            queryXml = queryXml.Substring(0, queryXml.Length - 1);
            queryXml += "]";
            queryXml = DESUECryptoServiceHelper.Encrypt(queryXml);
            if (UEConnectType == "3")
            {
                queryXml = "{\"apiname\":\"taldavel.storage.storedcard.recharge\",\"parames\":\"" + queryXml + "\"} ";
            }
            else
            {
                interfaceName = TaldaVelInterFaceName.ylSCardrecharge;
            }
            #endregion
        }//充值
        else if (finttype == "2")
        {
            #region 储值卡消费
            // Consume: same per-Filter array as recharge, but it also carries password, discount
            // amount, the line's own fintType and the validbyonline flag.
            doc.LoadXml(queryDecryptXml);
            nodeCode = doc.GetElementsByTagName("Filter");
            queryXml = "[";
            foreach (XmlNode node in nodeCode)
            {
                fchrGatheringVouchDetailID = GetQueryFieldValueByName(node, "fchrGatheringVouchDetailID");
                fchrMemo = GetQueryFieldValueByName(node, "fchrMemo");
                flotDisAmount = GetQueryFieldValueByName(node, "flotDisAmount");
                fchrPassword = GetQueryFieldValueByName(node, "fchrPassword");
                flotAmount = GetQueryFieldValueByName(node, "flotAmount");
                fchrStoreDefineID = GetQueryFieldValueByName(node, "fchrStoreDefineID");
                fchrMaker = GetQueryFieldValueByName(node, "fchrMaker");
                fchrStoredCode = GetQueryFieldValueByName(node, "fchrStoredCode");
                fintType = GetQueryFieldValueByName(node, "fintType");
                getStoreInfo(fchrStoreDefineID, ref fchrStoreCode, ref fchrStoreName);
                #region 取储值卡的会员信息
                getVIPinfo(fchrStoredCode, ref fchrConsumerCode, ref fchrConsumerName, ref fchrConsumerPhone);
                #endregion
                queryXml = queryXml + "{\"storecode\":\"" + JsonText(fchrStoreCode) + "\",\"storename\":\"" + JsonText(fchrStoreName) + "\",\"validbyonline\":\"" + JsonText(fchrEAICode) + "\",\"pwd\":\"" + JsonText(fchrPassword) + "\",\"amount\":\"" + JsonText(flotAmount) + "\",\"coperator\":\"" + JsonText(fchrMaker) + "\",\"gatherdetailid\":\"" + JsonText(fchrGatheringVouchDetailID) + "\",\"cmemo\":\"" + JsonText(fchrMemo) + "\",\"disamount\":\"" + JsonText(flotDisAmount) + "\",\"fintType\":\"" + JsonText(fintType) + "\",\"ccode\":\"" + JsonText(fchrConsumerCode) + "\",\"cname\":\"" + JsonText(fchrConsumerName) + "\",\"cphone\":\"" + JsonText(fchrConsumerPhone) + "\",\"cardcode\":\"" + JsonText(fchrStoredCode) + "\"},";
            }
            queryXml = queryXml.Substring(0, queryXml.Length - 1);
            queryXml += "]";
            queryXml = DESUECryptoServiceHelper.Encrypt(queryXml);
            if (UEConnectType == "3")
            {
                queryXml = "{\"apiname\":\"taldavel.storage.storedcard.consume\",\"parames\":\"" + queryXml + "\"} ";
            }
            else
            {
                interfaceName = TaldaVelInterFaceName.ylSCardconsume;
            }
            #endregion
        }//储值卡消费
        else if (finttype == "4")
        {
            #region 储值卡查询记录
            // Record query: sends card code, customer name and phone, begin/end dates and the
            // fbitRelating flag, unless filterwhere supplies the whole payload.
            if (filterwhere == "")
            {
                fchrStoredCode = GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");
                string fdtmBeginDate = GetQueryFieldValue(queryDecryptXml, "fdtmBeginDate");
                string fdtmEndDate = GetQueryFieldValue(queryDecryptXml, "fdtmEndDate");
                fchrConsumerName = GetQueryFieldValue(queryDecryptXml, "fchrCustomerName");
                fchrConsumerPhone = GetQueryFieldValue(queryDecryptXml, "fchrCustomerPhone");
                string fbitRelating = GetQueryFieldValue(queryDecryptXml, "fbitRelating");
                queryXml = "{\"fbrelating\":\"" + JsonText(fbitRelating) + "\",\"cname\":\"" + JsonText(fchrConsumerName) + "\",\"cphone\":\"" + JsonText(fchrConsumerPhone) + "\",\"bdate\":\"" + JsonText(fdtmBeginDate) + "\",\"edate\":\"" + JsonText(fdtmEndDate) + "\",\"cardcode\":\"" + JsonText(fchrStoredCode) + "\"}";
            }
            else
            {
                queryXml = filterwhere;
            }
            queryXml = DESUECryptoServiceHelper.Encrypt(queryXml);
            if (UEConnectType == "3")
            {
                queryXml = "{\"apiname\":\"taldavel.storage.storedcard.querycardamount\",\"parames\":\"" + queryXml + "\"} ";
            }
            else
            {
                interfaceName = TaldaVelInterFaceName.ylSCardqueryrecord;
            }
            #endregion
        }//储值卡查询记录
        else if (finttype == "5")
        {
            #region 储值卡止付(挂失)
            // Stop or resume: the fbitIsStop filter value is sent as "isstop" with the store and
            // operator. This method does not change the local storedcard row; updateCardStop does
            // that.
            fchrStoreDefineID = GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
            fchrOperator = GetQueryFieldValue(queryDecryptXml, "fchrOperator");
            getStoreInfo(fchrStoreDefineID, ref fchrStoreCode, ref fchrStoreName);
            string fbitisstop = GetQueryFieldValue(queryDecryptXml, "fbitIsStop");
            queryXml = "{\"storecode\":\"" + JsonText(fchrStoreCode) + "\",\"storename\":\"" + JsonText(fchrStoreName) + "\",\"isstop\":\"" + JsonText(fbitisstop) + "\",\"coperator\":\"" + JsonText(fchrOperator) + "\",\"cardcode\":\"" + JsonText(fchrStoredCode) + "\"} ";
            queryXml = DESUECryptoServiceHelper.Encrypt(queryXml);
            if (UEConnectType == "3")
            {
                queryXml = "{\"apiname\":\"taldavel.storage.storedcard.setused\",\"parames\":\"" + queryXml + "\"} ";
            }
            else
            {
                interfaceName = TaldaVelInterFaceName.ylSCardsetused;
            }
            #endregion
        }//储值卡止付（挂失）
        else if (finttype == "6")
        {
            #region 储值卡迁卡
            // Change card: amount, discount amount and password are read from the local storedcard
            // row of the new card code. getCardInfo only matches cards with fbitUE=0 and
            // fbitNoused=0, and leaves these values untouched when it finds no row.
            fchrStoreDefineID = GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
            fchrNewCardCode = GetQueryFieldValue(queryDecryptXml, "fchrNewStoredCode");
            fchrOperator = GetQueryFieldValue(queryDecryptXml, "fchrOperator");
            getStoreInfo(fchrStoreDefineID, ref fchrStoreCode, ref fchrStoreName);
            getCardInfo(fchrNewCardCode, ref flotAmount, ref flotDisAmount, ref fchrPassword);
            queryXml = "{\"storecode\":\"" + JsonText(fchrStoreCode) + "\",\"amount\":\"" + JsonText(flotAmount) + "\",\"disamount\":\"" + JsonText(flotDisAmount) + "\",\"storename\":\"" + JsonText(fchrStoreName) + "\",\"coperator\":\"" + JsonText(fchrOperator) + "\",\"newcardcode\":\"" + JsonText(fchrNewCardCode) + "\",\"cardcode\":\"" + JsonText(fchrStoredCode) + "\"} ";
            queryXml = DESUECryptoServiceHelper.Encrypt(queryXml);
            if (UEConnectType == "3")
            {
                queryXml = "{\"apiname\":\"taldavel.storage.storedcard.changecard\",\"parames\":\"" + queryXml + "\"} ";
            }
            else
            {
                interfaceName = TaldaVelInterFaceName.ylSCardchangecard;
            }
            #endregion
        }//储值卡迁卡
        else if (finttype == "8")
        {
            #region 储值卡冲销
            // Write-off sends only the gathering detail id, which arrives in the card-code
            // argument.
            queryXml = "{\"gatherdetailid\":\"" + JsonText(fchrStoredCode) + "\"} ";
            queryXml = DESUECryptoServiceHelper.Encrypt(queryXml);
            if (UEConnectType == "3")
            {
                queryXml = "{\"apiname\":\"taldavel.storage.storedcard.setabort\",\"parames\":\"" + queryXml + "\"} ";
            }
            else
            {
                interfaceName = TaldaVelInterFaceName.ylSCardsetabort;
            }
            #endregion
        }//储值卡冲销
        else if (finttype == "9")
        {
            #region 储值卡校验密码
            // Password check sends the typed password, the card code and the validbyonline flag.
            fchrPassword = GetQueryFieldValue(queryDecryptXml, "fchrPassword");
            queryXml = "{\"pwd\":\"" + JsonText(fchrPassword) + "\",\"validbyonline\":\"" + JsonText(fchrEAICode) + "\",\"cardcode\":\"" + JsonText(fchrStoredCode) + "\"} ";
            queryXml = DESUECryptoServiceHelper.Encrypt(queryXml);
            if (UEConnectType == "3")
            {
                queryXml = "{\"apiname\":\"taldavel.storage.storedcard.checkpwd\",\"parames\":\"" + queryXml + "\"} ";
            }
            else
            {
                interfaceName = TaldaVelInterFaceName.ylSCardvalidpassword;
            }
            #endregion
        }//储值卡校验密码
        else if (finttype == "10")
        {
            #region 储值卡修改密码
            // Password change sends the new password with the store code/name and operator.
            fchrStoreDefineID = GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
            fchrPassword = GetQueryFieldValue(queryDecryptXml, "fchrPassword");
            fchrOperator = GetQueryFieldValue(queryDecryptXml, "fchrOperator");
            getStoreInfo(fchrStoreDefineID, ref fchrStoreCode, ref fchrStoreName);
            queryXml = "{\"storecode\":\"" + JsonText(fchrStoreCode) + "\",\"coperator\":\"" + JsonText(fchrOperator) + "\",\"storename\":\"" + JsonText(fchrStoreName) + "\",\"pwd\":\"" + JsonText(fchrPassword) + "\",\"cardcode\":\"" + JsonText(fchrStoredCode) + "\"} ";
            bCode = uCode.GetBytes(queryXml);
            queryXml = uCode.GetString(bCode);
            queryXml = DESUECryptoServiceHelper.Encrypt(queryXml);
            if (UEConnectType == "3")
            {
                queryXml = "{\"apiname\":\"taldavel.storage.storedcard.updatepwd\",\"parames\":\"" + queryXml + "\"} ";
            }
            else
            {
                interfaceName = TaldaVelInterFaceName.ylSCardupdatepassword;
            }
            #endregion
        }//储值卡修改密码
        //22绑定储值卡或者实体卡要走
        else if (finttype == "22")
        {
            #region 绑定储值卡号或者实体卡号
            // Bind: without filterwhere the payload carries customer code, name and phone, the
            // operator, the gathering detail id, and the card's local amount and discount from
            // getCardInfo.
            if (filterwhere == "")
            {
                fchrConsumerCode = GetQueryFieldValue(queryDecryptXml, "fchrCustomerCode");
                fchrConsumerName = GetQueryFieldValue(queryDecryptXml, "fchrCustomerName");
                fchrConsumerPhone = GetQueryFieldValue(queryDecryptXml, "fchrCustomerPhone");
                fchrPassword = GetQueryFieldValue(queryDecryptXml, "fchrPassword");
                fchrStoreDefineID = GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
                fchrOperator = GetQueryFieldValue(queryDecryptXml, "fchrOperator");
                getStoreInfo(fchrStoreDefineID, ref fchrStoreCode, ref fchrStoreName);
                // The card's stored password is written into fchrMemo here, since getCardInfo's
                // last ref parameter is the password.
                getCardInfo(fchrStoredCode, ref flotAmount, ref flotDisAmount, ref fchrMemo);
                fchrGatheringVouchDetailID = GetQueryFieldValue(queryDecryptXml, "fchrGatheringVouchDetailID");
                if (fchrPassword == "")
                {
                    fchrMemo = fchrPassword;
                }
                queryXml = "{\"storecode\":\"" + JsonText(fchrStoreCode) + "\",\"storename\":\"" + JsonText(fchrStoreName) + "\",\"gatherdetailid\":\"" + JsonText(fchrGatheringVouchDetailID) + "\",\"amount\":\"" + JsonText(flotAmount) + "\",\"coperator\":\"" + JsonText(fchrOperator) + "\",\"disamount\":\"" + JsonText(flotDisAmount) + "\",\"pwd\":\"" + JsonText(fchrPassword) + "\",\"ccode\":\"" + JsonText(fchrConsumerCode) + "\",\"cname\":\"" + JsonText(fchrConsumerName) + "\",\"cphone\":\"" + JsonText(fchrConsumerPhone) + "\",\"cardcode\":\"" + JsonText(fchrStoredCode) + "\"}";
            }
            else
            {
                queryXml = filterwhere;
            }
            // The plain payload is logged before encryption, with any "pwd" value replaced by
            // asterisks by the regular expression.
            Tracer.WriteLine("储值卡直连调u易联字符串：" + System.Text.RegularExpressions.Regex.Replace(queryXml ?? "", "\"pwd\":\"[^\"]*\"", "\"pwd\":\"******\""));
            queryXml = DESUECryptoServiceHelper.Encrypt(queryXml);
            if (UEConnectType == "3")
            {
                queryXml = "{\"apiname\":\"taldavel.storage.storedcard.bind\",\"parames\":\"" + queryXml + "\"} ";
            }
            else
            {
                interfaceName = TaldaVelInterFaceName.ylbindcard;
            }
            #endregion
        }//绑定储值卡或者实体卡要走
        else if (finttype == "23")
        {
            // Scan code: the card-code argument is sent as "paycode", unless filterwhere supplies
            // the whole payload.
            if (filterwhere == "")
            {
                queryXml = "{\"paycode\":\"" + JsonText(fchrStoredCode) + "\"}";
            }
            else
            {
                queryXml = filterwhere;
            }
            queryXml = DESUECryptoServiceHelper.Encrypt(queryXml);
            if (UEConnectType == "3")
            {
                queryXml = "{\"apiname\":\"taldavel.storage.storedcard.scancode\",\"parames\":\"" + queryXml + "\"} ";
            }
            else
            {
                interfaceName = TaldaVelInterFaceName.ylscancode;
            }
        }

        //2的话走直连
        if (UEConnectType == "3")
        {
            #region U8连接易联
            // The ufinterface envelope targets receiver u8 with roottag VM_yilianpost. fchrSender
            // is never assigned, so the sender attribute is empty. The encrypted JSON goes in a
            // CDATA section so its characters need no XML escaping.
            string InXml = "<?xml version='1.0' encoding='utf-8'?> \r\n                                <ufinterface  sender='" + fchrSender + "' receiver='u8'  roottag='VM_yilianpost' proc='query'  maxdataitems='2000'  needpage='' codeexchanged='n' paginate='0'> ";
            InXml = InXml + "<![CDATA[" + queryXml + "]]>";
            InXml += " </ufinterface>";
            Tracer.WriteLine("储值卡调u易联字符串：" + InXml);
            // The envelope route can return a service code through the ref parameter; the direct
            // route below never sets it.
            result = o2ohandler.GetResultFromBackUE(InXml, ref error, ref errorcode, ref code);
            Tracer.WriteLine("储值卡调u易联返回字符串：" + result);
            #endregion
        }
        else
        {
            #region 2直连
            Tracer.WriteLine("储值卡直连调u易联字符串：" + queryXml);
            // Uses the token loaded in the connect-type-2 step above, passing its access token and
            // secret.
            result = o2ohandler.GetResultFromBackByUE("1", interfaceName, queryXml, taldaVelAPIToken.Fchraccesstoken, taldaVelAPIToken.FchrSecret, ref error);
            Tracer.WriteLine("储值卡直连易联返回字符串：" + result);
            #endregion
        }
        // A code from the envelope route becomes the error only when no error text was set, so an
        // existing message takes precedence.
        if (code != "" && error == "")
        {
            error = code;
        }
        return result;
    }

    /// <summary>
    /// True when any StoredCardRecord row exists for the gathering detail id, meaning the card
    /// change for that payment was recorded locally.
    /// </summary>
    public bool storedCardChangeOk(string gtheringerid)
    {
        string sql = string.Format("select flotCurrentAmount  from StoredCardRecord with(nolock)   where fchrGatheringvouchDetailID='{0}'", EscapeSql(gtheringerid));
        DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            return true;
        }
        return false;
    }

    /// <summary>
    /// Reads the card from the back database named by DatabaseUtility, limited to rows with
    /// fbitNoused = 0. True when fbitUE is 1 or "true". False when the row exists without that
    /// flag. A card code with no matching row also returns true.
    /// </summary>
    public bool isUECard(string cardcode)
    {
        string sql = string.Format("select fchrStoredCardCode,fbitUE from [" + DatabaseUtility.GetBackDataBaseName() + "].dbo.storedcard with(nolock)   where fbitNoused = 0 and fchrStoredCardCode='{0}'", EscapeSql(cardcode));
        DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            // fbitUE may come back as "1" or as a bit rendered "True", so both forms are compared.
            if (ds.Tables[0].Rows[0]["fbitUE"].ToString() == "1" || (ds.Tables[0].Rows[0]["fbitUE"].ToString().ToLower() == ("true")))
            {
                return true;
            }
            return false;
        }
        return true;
    }

    /// <summary>
    /// 储值卡退款支付方式若下载则不支持退款
    /// </summary>
    /// <param name="fchrGatheringVouchDetailID"></param>
    /// <returns></returns>
    public bool isUECardRecord(string fchrGatheringVouchDetailID)
    {
        // Returns false when a local StoredCardRecord row already exists for the detail id, and
        // true otherwise. This is the reverse of storedCardChangeOk.
        string sql = string.Format("select top 1 fchrGatheringVouchDetailID from dbo.StoredCardRecord  with(nolock)  where fchrGatheringVouchDetailID='{0}'", EscapeSql(fchrGatheringVouchDetailID));
        DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            return false;
        }
        return true;
    }

    /// <summary>
    /// Returns the card ID of a card with fbitNoused = 0 for the given code and reports its stop
    /// flag through fbitIsStop. Both are empty when no such card exists.
    /// </summary>
    public string isCustomedCard(string cardcode, ref string fbitIsStop)
    {
        fbitIsStop = "";
        string sql = string.Format("select fchrStoredCardID,fchrCustomerPhone,fbitIsStop  from storedcard with(nolock)   where  fbitNoused = 0 and fchrStoredCardCode='{0}'", EscapeSql(cardcode));
        DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            fbitIsStop = ds.Tables[0].Rows[0]["fbitIsStop"].ToString();
            return ds.Tables[0].Rows[0]["fchrStoredCardID"].ToString();
        }
        return "";
    }

    /// <summary>
    /// 是不是u易联会员
    /// </summary>
    /// <param name="fchrVipConsumerID"></param>
    /// <returns></returns>
    public bool isueueUECustomed(string fchrVipConsumerID)
    {
        // ISNULL turns a NULL open ID into '', so NULL and empty both count as not linked. A
        // consumer that is not found also returns false.
        string sql = string.Format("select ISNULL(fchropenID,'')  AS fchropenID  from vipconsumer with(nolock)   where   fchrVipConsumerID='{0}'", EscapeSql(fchrVipConsumerID));
        DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            string fchropenID = ds.Tables[0].Rows[0]["fchropenID"].ToString();
            if (fchropenID == "")
            {
                return false;
            }
            return true;
        }
        return false;
    }

    /// <summary>
    /// Fills amount, discount and password from the card row with fbitUE=0 and fbitNoused=0. When
    /// no row matches, the ref arguments keep whatever the caller passed in.
    /// </summary>
    public void getCardInfo(string cardcode, ref string flotAmount, ref string flotDiscount, ref string fchrPassword)
    {
        string sql = string.Format("select fchrStoredCardCode,flotAmount,flotDiscount ,fbitNoused ,fchrPassword ,fchrCustomerPhone from storedcard with(nolock)   where fbitUE =0 and fbitNoused = 0 and fchrStoredCardCode='{0}'", EscapeSql(cardcode));
        DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            flotAmount = ds.Tables[0].Rows[0]["flotAmount"].ToString();
            flotDiscount = ds.Tables[0].Rows[0]["flotDiscount"].ToString();
            fchrPassword = ds.Tables[0].Rows[0]["fchrPassword"].ToString();
        }
    }

    /// <summary>
    /// Marks a local card as bound and links it to a member in one SQL batch. Everything runs only
    /// when the card exists with fbitUE&lt;&gt;1, so rows that are already bound are skipped. A
    /// NULL fbitUE also fails that test under SQL comparison rules. Always returns true.
    /// </summary>
    public bool updateCardInfo(string cardcode, string queryDecryptXml)
    {
        string fchrStoreDefineID = GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
        string fchrOperator = GetQueryFieldValue(queryDecryptXml, "fchrOperator");
        string fchrCustomerCode = GetQueryFieldValue(queryDecryptXml, "fchrCustomerCode");
        string fchrGatheringVouchDetailID = GetQueryFieldValue(queryDecryptXml, "fchrGatheringVouchDetailID");
        // Cleared right after being read, so the update writes an empty customer code.
        fchrCustomerCode = "";
        string fchrCustomerName = GetQueryFieldValue(queryDecryptXml, "fchrCustomerName");
        string fchrCustomerPhone = GetQueryFieldValue(queryDecryptXml, "fchrCustomerPhone");
        string sql = string.Format("if exists(select 1 from storedcard with(nolock) where fchrStoredCardCode='{0}' and fbitUE<>1)", EscapeSql(cardcode));
        sql += " begin ";
        sql += "" + string.Format("update storedcard set fbitUE=1,fchrCustomerPhone='{0}',fchrCustomerCode='{1}',fchrCustomerName='{2}'  where   fchrStoredCardCode='{3}'", EscapeSql(fchrCustomerPhone), EscapeSql(fchrCustomerCode), EscapeSql(fchrCustomerName), EscapeSql(cardcode)) + "" + "";
        // The store's brand limits the member lookup. The member is found by mobile phone within
        // that brand, and the vipcards row whose code equals the stored-card code is reassigned to
        // that member.
        sql += string.Format("declare @fchrBrandID VARCHAR(50)  select @fchrBrandID=CAST(fchrBrandID AS VARCHAR(50))  from StoreDefine where fchrStoreDefineID='{0}' ", EscapeSql(fchrStoreDefineID));
        sql += string.Format(" declare @fchrvipID VARCHAR(50) select @fchrvipID=CAST(fchrVIPConsumerID AS VARCHAR(50)) from vipconsumer sd with(nolock) where sd.fnarmobilephone='{0}' and sd.fchrBrandID=@fchrBrandID UPDATE vipcards set fchrVIPConsumerID=@fchrvipID  where vipcards.fnarVIPCardCode='{1}' ", EscapeSql(fchrCustomerPhone), EscapeSql(cardcode));
        // Logs operation type 22 in StoredCardOperatingLog. The next insert writes a type-22
        // StoredCardRecord with the card's current amount as both current and operation amount.
        sql += "" + " insert into StoredCardOperatingLog (fchrStoredCardID,fdtmOperatingDate,ftinType,fchrOperater,fchrStoreDefineID) select fchrStoredCardID,getdate(),'22' ,'" + EscapeSql(fchrOperator) + "','" + EscapeSql(fchrStoreDefineID) + "' from storedcard with(nolock) where fchrStoredCardCode='" + EscapeSql(cardcode) + "' ";
        sql += "" + " insert into StoredCardRecord (fchrStoredCardID,fdtmOperatingDate,fintType,flotCurrentAmount,flotAmount,fchrMemo,fchrMaker ,flotDiscount,fchrGatheringVouchDetailID,flotUseDiscount) select fchrStoredCardID,getdate(),'22',flotAmount,flotAmount,fchrMemo ,'" + EscapeSql(fchrOperator) + "',flotDiscount ,'" + EscapeSql(fchrGatheringVouchDetailID) + "',0 from storedcard with(nolock) where fchrStoredCardCode='" + EscapeSql(cardcode) + "'";
        // Passes the member ID resolved above to the procedure; if no member matched the phone,
        // the variable is NULL.
        sql += "  EXEC dt_RM_VipConsumerCardCodes  @fchrvipID ";
        sql += "  end ";
        DatabaseUtility.RunNonQuery(sql);//储值卡UE绑定标志位
        return true;
    }

    /// <summary>
    /// Writes the stop flag to the card. "1" stamps fdtmLastStop with the server time; any other
    /// value clears it. Always returns true.
    /// </summary>
    public bool updateCardStop(string cardcode, string fbitStop)
    {
        string sql = "";
        if (fbitStop == "1")
        {
            sql = string.Format("update storedcard set fbitIsStop='{0}',fdtmLastStop=getdate()  where   fchrStoredCardCode='{1}'", EscapeSql(fbitStop), EscapeSql(cardcode));
        }
        else
        {
            sql = string.Format("update storedcard set fbitIsStop='{0}',fdtmLastStop=null  where   fchrStoredCardCode='{1}'", EscapeSql(fbitStop), EscapeSql(cardcode));
        }
        DatabaseUtility.RunNonQuery(sql);
        return true;
    }

    /// <summary>
    /// Records a card change through the dt_RM_SetCardVIPchangeInfo procedure. The change type is
    /// shifted by 10, so "1" becomes 11 and "2" becomes 12. An empty type sends 0, and a
    /// non-numeric type throws from Convert.ToInt32.
    /// </summary>
    public void changeCard(string queryDecryptXml, string sfchrStoredCardID, string sfchrStoredCardIDNew, string newcardcode, string cardcode)
    {
        string fchrChangeType = GetQueryFieldValue(queryDecryptXml, "fchrChangeType");
        string fchrStoreDefineID = GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
        string fchrVIPClassID = GetQueryFieldValue(queryDecryptXml, "fchrVIPClassID");
        string fchrOperator = GetQueryFieldValue(queryDecryptXml, "fchrOperator");
        string flotRealAmount = GetQueryFieldValue(queryDecryptXml, "flotRealAmount");
        int fintctype = 0;
        if (fchrChangeType != "")
        {
            fintctype = Convert.ToInt32(fchrChangeType) + 10;
        }
        SqlParameter[] parameter = new SqlParameter[7] {
            new SqlParameter("@newcardcode",SqlDbType.VarChar),new SqlParameter("@cardcode",SqlDbType.VarChar),new SqlParameter("@sfchrStoredCardID",SqlDbType.VarChar)
            ,new SqlParameter("@fintctype",SqlDbType.VarChar),new SqlParameter("@sfchrOperater",SqlDbType.VarChar)
            ,new SqlParameter("@sfchrStoreDefineID",SqlDbType.VarChar),new SqlParameter("@sfchrStoredCardIDNew",SqlDbType.VarChar)
        };
        parameter[0].Value = newcardcode;
        parameter[1].Value = cardcode;
        parameter[2].Value = sfchrStoredCardID;
        parameter[3].Value = fintctype;
        parameter[4].Value = fchrOperator;
        parameter[5].Value = fchrStoreDefineID;
        parameter[6].Value = sfchrStoredCardIDNew;
        DatabaseUtility.RunProc("dt_RM_SetCardVIPchangeInfo", parameter);
    }


    /// <summary>
    /// True when the yyyy-MM-dd date is strictly after today, comparing year, then month, then day.
    /// An empty string counts as no expiry and returns true. An expiry equal to today, in the past,
    /// or failing to parse returns false, because the exception is swallowed.
    /// </summary>
    public bool haveInvalid(string dateInvalid)
    {
        if (dateInvalid == "")
        {
            return true;
        }
        string[] datearray = dateInvalid.Split(new char[] { '-' });
        try
        {
            // A later year wins at once. A same-year date is decided by month, and only a same
            // month falls through to the day comparison.
            if (Convert.ToInt32(datearray[0]) - System.DateTime.Now.Year > 0)
            {
                return true;
            }
            else if (Convert.ToInt32(datearray[0]) == System.DateTime.Now.Year && Convert.ToInt32(datearray[1]) - System.DateTime.Now.Month > 0)
            {
                return true;
            }
            else if (Convert.ToInt32(datearray[0]) == System.DateTime.Now.Year && Convert.ToInt32(datearray[1]) == System.DateTime.Now.Month && Convert.ToInt32(datearray[2]) - System.DateTime.Now.Day > 0)
            {
                return true;
            }
        }
        catch (Exception ex)
        {
        }
        return false;
    }

    /// <summary>
    /// Checks whether a card with fbitNoUsed=0 can be bound. It returns a Chinese message for an
    /// already bound card, an expired card, or an unknown card code, and an empty string when the
    /// card may be bound.
    /// </summary>
    public string JustStoreCardInfo(string fchrStoredCode)
    {
        string fbitUE = "0";
        // CONVERT style 121 cut to 10 characters yields yyyy-mm-dd, the exact form haveInvalid
        // splits on '-'.
        string sql = string.Format("select case when fdtmInvalidDate is null then null else CONVERT(varchar(10),fdtmInvalidDate,121) end as fdtmInvalidDate,fbitUE  from storedcard  with(nolock)   where fchrStoredCardCode ='{0}' and fbitNoUsed=0 ", EscapeSql(fchrStoredCode));
        DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            if (ds.Tables[0].Rows[0]["fbitUE"] != null)
            {
                fbitUE = ds.Tables[0].Rows[0]["fbitUE"].ToString();
            }
            if (fbitUE == "1" || fbitUE.ToLower() == ("true"))
            {
                return "储值卡卡号已绑定！";
            }
            // A NULL expiry date skips the check, so cards without an expiry never report as
            // expired.
            if (ds.Tables[0].Rows[0]["fdtmInvalidDate"] != DBNull.Value)
            {
                string fdtmInvalidDate = ds.Tables[0].Rows[0]["fdtmInvalidDate"].ToString();
                if (!haveInvalid(fdtmInvalidDate))
                {
                    return "储值卡已经超过了有效期！";
                }
            }
            return "";
        }
        else
        {
            return "储值卡卡号不存在！";
        }
    }

    /// <summary>
    /// 获取门店编号
    /// </summary>
    /// <param name="fchrstoredefineid"></param>
    /// <param name="fchrStoreCode"></param>
    /// <param name="fchrStoreName"></param>
    public void getStoreInfo(string fchrstoredefineid, ref string fchrStoreCode, ref string fchrStoreName)
    {
        string sql = string.Format("select fchrStoreCode,fchrStoreName  from StoreDefine  with(nolock)   where fchrstoredefineid ='{0}'", EscapeSql(fchrstoredefineid));
        fchrStoreCode = "";
        fchrStoreName = "";
        DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            fchrStoreCode = ds.Tables[0].Rows[0]["fchrStoreCode"].ToString();
            fchrStoreName = ds.Tables[0].Rows[0]["fchrStoreName"].ToString();
        }
    }

    /// <summary>
    /// Finds the member that owns a VIP card with this code through the vipcards join. All three
    /// outputs are reset first and stay empty when nothing matches.
    /// </summary>
    public void getVIPinfo(string fnarVIPCardCode, ref string fnarconsumercode, ref string fnarconsumername, ref string fnarmobilephone)
    {
        fnarconsumercode = "";
        fnarconsumername = "";
        fnarmobilephone = "";
        string sql = string.Format("select top 1 fnarconsumercode,fnarconsumername,fnarmobilephone from vipconsumer a with(nolock)  inner join   vipcards b with(nolock)   on a.fchrVIPConsumerID=b.fchrVIPConsumerID where b.fnarVIPCardCode ='{0}'", EscapeSql(fnarVIPCardCode));
        DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            fnarconsumercode = ds.Tables[0].Rows[0]["fnarconsumercode"].ToString();
            fnarconsumername = ds.Tables[0].Rows[0]["fnarconsumername"].ToString();
            fnarmobilephone = ds.Tables[0].Rows[0]["fnarmobilephone"].ToString();

        }
    }
    /// <summary>
    /// 将储值卡卡号信息与已下载的储值卡信息合并
    /// </summary>
    /// <param name="UEConnectType"></param>
    /// <param name="cardcode"></param>
    /// <param name="ds"></param>
    /// <param name="returninfo"></param>
    /// <returns></returns>
    public DataSet CombineStoreCardInfo(string UEConnectType, string cardcode, System.Data.DataSet ds, string returninfo)
    {
        #region 转储值卡
        XmlDocument doc = new XmlDocument();
        doc.XmlResolver = null;
        XmlDocument node = null;
        string querystring = "";
        string code = "";
        string stringread = "";
        // Envelope replies are XML whose text is a JSON object with "code" and "data". Only code
        // "1" is decoded: data is decrypted and wrapped as {"data":...}, so DeserializeXmlNode
        // builds a root element named data.
        if (UEConnectType == "3")
        {
            doc.LoadXml(returninfo);
            stringread = doc.DocumentElement.InnerText;
            if (stringread != "")
            {
                node = JsonConvert.DeserializeXmlNode(stringread);
                if (doc != null)
                {
                    code = node.DocumentElement.SelectSingleNode("code").InnerText;
                    if (code == "1")
                    {
                        querystring = node.DocumentElement.SelectSingleNode("data").InnerText;
                        querystring = DESUECryptoServiceHelper.Decrypt(querystring);
                        querystring = "{\"data\":" + querystring + "}";
                    }
                }
            }
        }
        else
        {
            // Other connect types receive JSON directly, and it is parsed as is.
            querystring = returninfo;
        }
        string fStorageBalance = "0";
        if (querystring != "")
        {
            XmlDocument doc1 = JsonConvert.DeserializeXmlNode(querystring);
            DataRow dr = ds.Tables[0].NewRow();
            dr["fchrStoredCardCode"] = cardcode;
            // Fields are read as children of the root element. An empty balance is stored as "0".
            fStorageBalance = doc1.DocumentElement.SelectSingleNode("fStorageBalance").InnerText;
            if (fStorageBalance == null || fStorageBalance == "")
            {
                fStorageBalance = "0";
            }
            dr["flotAmount"] = fStorageBalance;
            dr["fchrCustomerName"] = doc1.DocumentElement.SelectSingleNode("fchrCustomerName").InnerText;
            dr["fchrCustomerPhone"] = doc1.DocumentElement.SelectSingleNode("fchrCustomerPhone").InnerText;
            dr["fchrCustomerCode"] = doc1.DocumentElement.SelectSingleNode("fchrCustomerCode").InnerText;
            // Rows built from the service reply carry the same fixed memo text, which marks them
            // as electronic membership cards.
            dr["fchrMemo"] = ("U会员电子会员卡");
            ds.Tables[0].Rows.Add(dr);
        }
        return ds;
        #endregion
    }
    /// <summary>
    /// 获取储值卡信息
    /// </summary>
    /// <param name="UEConnectType"></param>
    /// <param name="cardcode"></param>
    /// <param name="returninfo"></param>
    /// <param name="fchrStoreDefineID"></param>
    /// <returns></returns>
    public DataSet getStoreCardInfo(string UEConnectType, string cardcode, string returninfo, string fchrStoreDefineID)
    {
        XmlDocument doc = new XmlDocument();
        doc.XmlResolver = null;
        XmlDocument node = null;
        string querystring = "";
        string code = "";
        string stringread = "";
        if (UEConnectType == "3")
        {
            doc.LoadXml(returninfo);
            stringread = doc.DocumentElement.InnerText;
            if (stringread != "")
            {
                node = JsonConvert.DeserializeXmlNode(stringread);
                if (doc != null)
                {
                    code = node.DocumentElement.SelectSingleNode("code").InnerText;
                    if (code == "1")
                    {
                        querystring = node.DocumentElement.SelectSingleNode("data").InnerText;
                        querystring = DESUECryptoServiceHelper.Decrypt(querystring);
                        querystring = "{\"data\":" + querystring + "}";
                    }
                }
            }
        }
        else
        {
            querystring = returninfo;
        }
        string cloums = "fchrAccountID,fchrStoredCardID,fchrStoredCardCode,fchrItemID,flotAmount,fchrCustomerName,fchrCustomerPhone,fchrCustomerCode,fdtmCreatedDate,fchrItemCode,fbitIsStop,fchrItemName,fdtmInvalidDate,fchrMemo,fchrSCID,flotDisAmount,fbitSaled,fchrPassWord,fbitUE,fNoPasswordLimit";
        string[] clomun = cloums.Split(new string[] {","}, StringSplitOptions.None);
        DataSet ds = null;
        string fStorageBalance = "0";
        string flotDiscount = "";
        if (querystring != "")
        {

            XmlDocument doc1 = JsonConvert.DeserializeXmlNode(querystring);
            ds = new DataSet();
            DataTable dt = new DataTable();
            DataColumn dc = null;
            foreach (string value in clomun)
            {
                // Only fbitIsStop is typed bool; every other column holds strings, including
                // amounts and dates.
                if (value == "fbitIsStop")
                {
                    dc = new DataColumn(value, typeof(bool));
                }
                else
                {
                    dc = new DataColumn(value, typeof(string));
                }
                dt.Columns.Add(dc);
            }
            // Read before the row is built. When the account has no fbitUE=1 item, the three item
            // columns stay DBNull.
            DataSet objDs = getItemInfo(fchrStoreDefineID);
            DataRow drnew = dt.NewRow();
            drnew["fchrStoredCardCode"] = cardcode;
            fStorageBalance = doc1.DocumentElement.SelectSingleNode("fStorageBalance").InnerText;
            if (fStorageBalance == null || fStorageBalance == "")
            {
                fStorageBalance = "0";
            }
            flotDiscount = doc1.DocumentElement.SelectSingleNode("flotDiscount").InnerText;
            if (flotDiscount == null || flotDiscount == "")
            {
                flotDiscount = "0";
            }
            drnew["flotAmount"] = fStorageBalance;
            drnew["flotDisAmount"] = flotDiscount;
            drnew["fbitSaled"] = "1";
            // Empty or "0" means not stopped; any other text, such as "1" or "true", marks the
            // card stopped.
            bool fbitIsStop = true;
            string fbitStoped = doc1.DocumentElement.SelectSingleNode("fbitIsStop").InnerText;
            if (fbitStoped == null || fbitStoped == "" || fbitStoped == ("0"))
            {
                fbitIsStop = false;
            }
            drnew["fbitIsStop"] = fbitIsStop;
            drnew["fchrCustomerName"] = doc1.DocumentElement.SelectSingleNode("fchrCustomerName").InnerText;
            drnew["fchrCustomerPhone"] = doc1.DocumentElement.SelectSingleNode("fchrCustomerPhone").InnerText;
            drnew["fchrCustomerCode"] = doc1.DocumentElement.SelectSingleNode("fchrCustomerCode").InnerText;
            drnew["fdtmCreatedDate"] = doc1.DocumentElement.SelectSingleNode("fdtmCreatedDate").InnerText;
            if (objDs != null && objDs.Tables.Count > 0 && objDs.Tables[0].Rows.Count > 0)
            {
                drnew["fchrItemID"] = objDs.Tables[0].Rows[0]["fchrItemID"];
                drnew["fchrItemCode"] = objDs.Tables[0].Rows[0]["fchrItemCode"];
                drnew["fchrItemName"] = objDs.Tables[0].Rows[0]["fchrItemName"];
            }
            drnew["fchrMemo"] = ("U会员电子会员卡");
            drnew["fbitUE"] = "1";
            drnew["fNoPasswordLimit"] = doc1.DocumentElement.SelectSingleNode("fNoPasswordLimit").InnerText;
            dt.Rows.Add(drnew);
            ds.Tables.Add(dt);
        }
        return ds;

    }
    /// <summary>
    /// 获取储值卡信息
    /// </summary>
    /// <param name="UEConnectType"></param>
    /// <param name="cardcode"></param>
    /// <param name="returninfo"></param>
    /// <param name="fchrStoreDefineID"></param>
    /// <param name="ds"></param>
    /// <returns></returns>
    public DataSet getStoreCardInfos(string UEConnectType, string cardcode, string returninfo, string fchrStoreDefineID, DataSet ds)
    {
        XmlDocument doc = new XmlDocument();
        doc.XmlResolver = null;
        XmlDocument node = null;
        string querystring = "";
        string code = "";
        string stringread = "";
        if (UEConnectType == "3")
        {
            doc.LoadXml(returninfo);
            stringread = doc.DocumentElement.InnerText;
            if (stringread != "")
            {
                node = JsonConvert.DeserializeXmlNode(stringread);
                if (doc != null)
                {
                    code = node.DocumentElement.SelectSingleNode("code").InnerText;
                    if (code == "1")
                    {
                        querystring = node.DocumentElement.SelectSingleNode("data").InnerText;
                        querystring = DESUECryptoServiceHelper.Decrypt(querystring);
                        querystring = "{\"data\":" + querystring + "}";
                    }
                }
            }
        }
        else
        {
            querystring = returninfo;
        }
        string fStorageBalance = "0";
        string flotDiscount = "";
        DataTable dt = null;
        if (querystring != "")
        {

            XmlDocument doc1 = JsonConvert.DeserializeXmlNode(querystring);
            if (ds == null)
            {
                string cloums = "fchrAccountID,fchrStoredCardID,fchrStoredCardCode,fchrItemID,flotAmount,fchrCustomerName,fchrCustomerPhone,fchrCustomerCode,fdtmCreatedDate,fbitIsStop,fdtmInvalidDate,fchrMemo,fchrSCID,flotDiscount,fintState,fchrPassWord,fbitUE";
                string[] clomun = cloums.Split(new string[] {","}, StringSplitOptions.None);
                ds = new DataSet();
                dt = new DataTable();
                DataColumn dc = null;
                foreach (string value in clomun)
                {
                    if (value == "fbitIsStop")
                    {
                        dc = new DataColumn(value, typeof(bool));
                    }
                    else if (value == "fbitUE")
                    {
                        dc = new DataColumn(value, typeof(bool));
                    }
                    else
                    {
                        dc = new DataColumn(value, typeof(string));
                    }
                    dt.Columns.Add(dc);
                }
                ds.Tables.Add(dt);
            }
            DataRow drnew = ds.Tables[0].NewRow();
            drnew["fchrStoredCardCode"] = cardcode;
            fStorageBalance = doc1.DocumentElement.SelectSingleNode("fStorageBalance").InnerText;
            if (fStorageBalance == null || fStorageBalance == "")
            {
                fStorageBalance = "0";
            }
            flotDiscount = doc1.DocumentElement.SelectSingleNode("flotDiscount").InnerText;
            if (flotDiscount == null || flotDiscount == "")
            {
                flotDiscount = "0";
            }
            drnew["flotAmount"] = fStorageBalance;
            drnew["flotDiscount"] = flotDiscount;
            drnew["fintState"] = "1";
            drnew["fbitUE"] = true;
            bool fbitIsStop = true;
            string fbitStoped = doc1.DocumentElement.SelectSingleNode("fbitIsStop").InnerText;
            if (fbitStoped == null || fbitStoped == "" || fbitStoped == ("0"))
            {
                fbitIsStop = false;
            }
            drnew["fbitIsStop"] = fbitIsStop;
            drnew["fchrCustomerName"] = doc1.DocumentElement.SelectSingleNode("fchrCustomerName").InnerText;
            drnew["fchrCustomerPhone"] = doc1.DocumentElement.SelectSingleNode("fchrCustomerPhone").InnerText;
            // The created date is set only when present, so an empty value leaves DBNull instead
            // of an empty string.
            if (doc1.DocumentElement.SelectSingleNode("fdtmCreatedDate").InnerText != "")
            {
                drnew["fdtmCreatedDate"] = doc1.DocumentElement.SelectSingleNode("fdtmCreatedDate").InnerText;
            }
            drnew["fchrMemo"] = ("U会员电子会员卡");
            ds.Tables[0].Rows.Add(drnew);
        }
        return ds;

    }

    /// <summary>
    /// 获取储值卡信息
    /// </summary>
    /// <param name="UEConnectType"></param>
    /// <param name="cardcode"></param>
    /// <param name="returninfo"></param>
    /// <returns></returns>
    public DataSet getStoreCardInfobyscancode(string UEConnectType, string cardcode, string returninfo)
    {
        XmlDocument doc = new XmlDocument();
        doc.XmlResolver = null;
        XmlDocument node = null;
        string querystring = "";
        string code = "";
        string stringread = "";
        if (UEConnectType == "3")
        {
            doc.LoadXml(returninfo);
            stringread = doc.DocumentElement.InnerText;
            if (stringread != "")
            {
                node = JsonConvert.DeserializeXmlNode(stringread);
                if (doc != null)
                {
                    code = node.DocumentElement.SelectSingleNode("code").InnerText;
                    if (code == "1")
                    {
                        querystring = node.DocumentElement.SelectSingleNode("data").InnerText;
                        querystring = DESUECryptoServiceHelper.Decrypt(querystring);
                        querystring = "{\"data\":" + querystring + "}";
                    }
                }
            }
        }
        else
        {
            querystring = returninfo;
        }
        string cloums = "fchrAccountID,fchrStoredCardID,fchrStoredCardCode,fchrItemID,flotAmount,fchrCustomerName,fchrCustomerPhone,fchrCustomerCode,fdtmCreatedDate,fchrItemCode,fbitIsStop,fchrItemName,fdtmInvalidDate,fchrMemo,fchrSCID,flotDisAmount,fbitSaled,fchrPassWord,flotNoPasswordLimit";
        string[] clomun = cloums.Split(new string[] {","}, StringSplitOptions.None);
        DataSet ds = null;
        string fStorageBalance = "0";
        string flotDiscount = "";
        if (querystring != "")
        {

            XmlDocument doc1 = JsonConvert.DeserializeXmlNode(querystring);
            ds = new DataSet();
            DataTable dt = new DataTable();
            DataColumn dc = null;
            foreach (string value in clomun)
            {
                if (value == "fbitIsStop")
                {
                    dc = new DataColumn(value, typeof(bool));
                }
                else
                {
                    dc = new DataColumn(value, typeof(string));
                }
                dt.Columns.Add(dc);
            }
            DataRow drnew = dt.NewRow();
            drnew["fchrStoredCardCode"] = doc1.DocumentElement.SelectSingleNode("cardcode").InnerText;
            fStorageBalance = doc1.DocumentElement.SelectSingleNode("fStorageBalance").InnerText;
            if (fStorageBalance == null || fStorageBalance == "")
            {
                fStorageBalance = "0";
            }
            flotDiscount = doc1.DocumentElement.SelectSingleNode("flotDiscount").InnerText;
            if (flotDiscount == null || flotDiscount == "")
            {
                flotDiscount = "0";
            }
            drnew["flotAmount"] = fStorageBalance;
            drnew["flotDisAmount"] = flotDiscount;
            drnew["fbitSaled"] = "1";
            drnew["fbitIsStop"] = false;
            drnew["fchrCustomerName"] = doc1.DocumentElement.SelectSingleNode("fchrCustomerName").InnerText;
            drnew["fchrCustomerPhone"] = doc1.DocumentElement.SelectSingleNode("fchrCustomerPhone").InnerText;
            drnew["fchrCustomerCode"] = doc1.DocumentElement.SelectSingleNode("cardcode").InnerText;
            drnew["flotNoPasswordLimit"] = doc1.DocumentElement.SelectSingleNode("iNoPasswordLimit").InnerText;

            drnew["fchrMemo"] = ("U会员电子会员卡");
            dt.Rows.Add(drnew);
            ds.Tables.Add(dt);
        }
        return ds;

    }

    /// <summary>
    /// 获取储值卡信息
    /// </summary>
    /// <param name="UEConnectType"></param>
    /// <param name="fchrMainID"></param>
    /// <param name="returninfo"></param>
    /// <returns></returns>
    public DataSet getCardRecordInfo(string UEConnectType, string fchrMainID, string returninfo)
    {
        if (returninfo == "")
        {
            return null;
        }
        XmlDocument doc = new XmlDocument();
        doc.XmlResolver = null;
        XmlDocument node = null;
        string querystring = "";
        string code = "";
        string stringread = "";
        if (UEConnectType == "3")
        {
            doc.LoadXml(returninfo);
            stringread = doc.DocumentElement.InnerText;
            if (stringread != "")
            {
                node = JsonConvert.DeserializeXmlNode(stringread);
                if (doc != null)
                {
                    code = node.DocumentElement.SelectSingleNode("code").InnerText;
                    if (code == "1")
                    {
                        querystring = node.DocumentElement.SelectSingleNode("data").InnerText;
                        querystring = DESUECryptoServiceHelper.Decrypt(querystring);
                        querystring = "{\"data\":" + querystring + "}";
                    }
                }
            }
        }
        else
        {
            querystring = returninfo;
        }
        string cloums = "fchrMainID,fchrNewStoredCardCode,fchrOldstoredcardcode,fdtmDisplayDate,fchrType,flotSaveAmount,flotExpensiveAmount,flotBackAmount,flotAmount,fchrMemo,flotRealAmount,flotDiscount,fchrItems,fchrMaker,gatherdetailid,flotDiscountAmount,fchrStoreName";
        string[] clomun = cloums.Split(new string[] {","}, StringSplitOptions.None);
        DataSet ds = null;
        if (querystring != "")
        {
            ds = new DataSet();
            DataTable dt = new DataTable();
            DataColumn dc = null;
            DataRow dr = null;
            foreach (string value in clomun)
            {
                dc = new DataColumn(value, typeof(string));
                dt.Columns.Add(dc);
            }
            JavaScriptSerializer json = new JavaScriptSerializer();
            // After the {"data":...} wrapping, each top-level value is either one object, giving
            // one row, or an array of objects, giving one row per element.
            Dictionary<string, object> contentToConvert = (Dictionary<string, object>)json.DeserializeObject(querystring);
            foreach (KeyValuePair<string, object> item in contentToConvert)
            {
                var value = item.Value;
                if (value.GetType() == typeof(Dictionary<string, object>))
                {
                    dr = dt.NewRow();
                    dr["fchrMainID"] = fchrMainID;
                    foreach (KeyValuePair<string, object> subitem in (value as Dictionary<string, object>))
                    {
                        // Keys appearing in the column list after its start are copied.
                        // fchrMainID, at position 0, is never overwritten from the reply.
                        if (cloums.IndexOf(subitem.Key) > 0)
                        {
                            dr[subitem.Key] = subitem.Value;
                        }
                        else if (subitem.Key == "fchrRetailVouchCode" && subitem.Value != null && subitem.Value.ToString() != "")
                        {
                            dr["gatherdetailid"] = subitem.Value;
                        }
                    }
                    dt.Rows.Add(dr);
                }
                else if (value.GetType() == typeof(object[]))
                {
                    object[] obj = (value as object[]);
                    for (var i = 0; i < obj.Length; i++)
                    {
                        dr = dt.NewRow();
                        dr["fchrMainID"] = fchrMainID;
                        foreach (KeyValuePair<string, object> subitem in (obj[i] as Dictionary<string, object>))
                        {
                            if (cloums.IndexOf(subitem.Key) > 0)
                            {
                                dr[subitem.Key] = subitem.Value;
                            }
                            else if (subitem.Key == "fchrRetailVouchCode")
                            {
                                dr["gatherdetailid"] = subitem.Value;
                            }
                        }
                        dt.Rows.Add(dr);
                    }
                }

            }
            ds.Tables.Add(dt);
        }
        return ds;

    }

    private DataSet getItemInfo(string storedefineID)
    {
        // TOP 1 without ORDER BY: with several fbitUE=1 items in the account, which one is
        // returned depends on the server.
        string sql = string.Format("select top 1 fchrItemID,fchrItemCode,fchrItemName from item with(nolock) where fbitUE=1 AND fchrAccountID in (select fchrAccountID from StoreDefine with(nolock)  where fchrStoreDefineID='{0}')", EscapeSql(storedefineID));
        return DatabaseUtility.ExecuteDataSet(sql);
    }

    /// <summary>
    /// Parses the whole XML on each call and returns the Value attribute of the first MyFilter
    /// whose Field attribute equals the name. Returns null when no element matches, so callers test
    /// for null as well as empty.
    /// </summary>
    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        XmlDocument retXmlDoc = new XmlDocument();
        retXmlDoc.XmlResolver = null;
        retXmlDoc.LoadXml(queryXml);

        XmlNodeList filterNodeCollection = retXmlDoc.GetElementsByTagName("MyFilter");
        foreach (XmlNode filterNode in filterNodeCollection)
        {
            if (filterNode.Attributes["Field"].Value == filedName)
            {
                string value = filterNode.Attributes["Value"].Value;
                return value;
            }
        }
        return null;
    }
    /// <summary>
    /// Looks only at MyFilter children of the given node, so each Filter element of a multi-line
    /// request is read on its own. Returns an empty string, not null, when the field is absent.
    /// Field names are placed into the XPath unescaped; the calls in this class pass literal names.
    /// </summary>
    private string GetQueryFieldValueByName(XmlNode rootnode, string filedName)
    {
        string strxop = "MyFilter[@Field='" + filedName + "']";
        XmlNode filterNode = rootnode.SelectSingleNode(strxop);
        if (filterNode != null)
        {
            return filterNode.Attributes["Value"].Value;
        }
        return "";
    }

    private static string EscapeSql(string value)
    {
        // Doubles single quotes so a value such as O'Neil becomes O''Neil inside a SQL string
        // literal; null stays null.
        return value == null ? null : value.Replace("'", "''");
    }

    private static string JsonText(string value)
    {
        // JsonConvert.ToString returns a quoted, escaped JSON string; dropping the first and last
        // character leaves the escaped body for splicing between existing quotes.
        string quoted = JsonConvert.ToString(value ?? "");
        return quoted.Substring(1, quoted.Length - 2);
    }

    /// <param name="fchrBrandID"></param>
    /// <param name="vipcode"></param>
    /// <param name="fchrstoreid"></param>
    /// <param name="error"></param>
    /// <returns></returns>
     public static TaldaVelTokInfo GetUEAuth(string fchrBrandID,string vipcode,string fchrstoreid,ref string error)
     {
         string sqlstr = " declare @fchrBrandID varchar(50)";
        TaldaVelTokInfo taldaVelToken=null;
        error = "";
        if (!string.IsNullOrEmpty(fchrBrandID))
        {
            sqlstr = sqlstr + " set @fchrBrandID='" + EscapeSql(fchrBrandID) + "'";
        }

        if (!string.IsNullOrEmpty(vipcode))
        {
            sqlstr = sqlstr + " if  isnull(@fchrBrandID,'')=''  begin select  @fchrBrandID=fchrBrandID  from vipcards vc WITH(NOLOCK)  inner join vipconsumer vp WITH(NOLOCK)  on vc.fchrvipconsumerid=vp.fchrvipconsumerid  where vc.fnarvipcardcode= '" + EscapeSql(vipcode) + "' end";
        }

        if (!string.IsNullOrEmpty(fchrstoreid))
        {
            sqlstr = sqlstr + "  if  isnull(@fchrBrandID,'')=''  begin select  @fchrBrandID=fchrBrandID  from storedefine WITH(NOLOCK)  where fchrstoredefineid= '" + EscapeSql(fchrstoreid) + "' end";
        }
        // Runs in the same batch as the declarations above; when no brand was resolved,
        // @fchrBrandID is NULL and the equality matches no row.
        string sql = " SELECT top 1 fchrSecret,fchrAppid,fchraccesstoken,fchrBrandID FROM dbo.TaldaVelTokenInfo WITH(NOLOCK) WHERE fchrBrandID=@fchrBrandID ";
        try
        {
            DataSet ds= DatabaseUtility.ExecuteDataSet(sqlstr+sql);
            if (ds != null && ds.Tables.Count > 0&&ds.Tables[0].Rows.Count>0)
            {
                taldaVelToken = new TaldaVelTokInfo();
                taldaVelToken.FchrSecret = ds.Tables[0].Rows[0]["fchrSecret"].ToString();
                taldaVelToken.FchrAppid = ds.Tables[0].Rows[0]["fchrAppid"].ToString();
                taldaVelToken.Fchraccesstoken = ds.Tables[0].Rows[0]["fchraccesstoken"].ToString();
                taldaVelToken.FchrBrandID = ds.Tables[0].Rows[0]["fchrBrandID"].ToString();
            }
            else
            {
                // A missing token row gives a Chinese message that the store's brand has no
                // authorization; exceptions give their own message instead.
                error = "门店所属品牌没有U会员授权！";
            }
        }
        catch (Exception ex)
        {
            error = ex.Message;
        }
        return taldaVelToken;
    }
    
    /// <summary>
    /// 获取Ui会员服务器IP地址
    /// </summary>
    /// <param name="error"></param>
    /// <returns></returns>
     public string getTaldaVelIP(ref string error)
     {
         error = "";
         string IP = "";
         try
         {
             string sql = "select value from UFIDA_U8_RetailCDXS..connparam with(nolock) where name='UEServerName' ";
             DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
             if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
             {
                 IP = ds.Tables[0].Rows[0]["value"].ToString();
             }
         }
         catch (Exception ex)
         {
             error = ex.Message;
         }
         return IP;
     }

     /// <summary>
     /// Reads the StoredCardConsumeNeedPwd setting of the account owning the store, from the back
     /// database. Returns an empty string when no setting exists or the query throws, which
     /// DealMethodUE treats as not "1".
     /// </summary>
     public string getStoredCardConsumeNeedPwd(string  fchrStoreDefineID)
     {
         string NeedPwd = "";
         try
         {
             string sql = "select fchrValue from [" + DatabaseUtility.GetBackDataBaseName() + "].dbo.Setting s with(nolock) inner join [" + DatabaseUtility.GetBackDataBaseName() + "].dbo.storedefine sd with(nolock) on s.fchrAccountID=sd.fchrAccountID and s.fchrParamterCode='StoredCardConsumeNeedPwd' and sd.fchrStoreDefineID='"+EscapeSql(fchrStoreDefineID)+"' ";
             DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
             if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
             {
                 NeedPwd = ds.Tables[0].Rows[0]["fchrValue"].ToString();
             }
         }
         catch (Exception ex)
         {
         }
         return NeedPwd;
     }

}
