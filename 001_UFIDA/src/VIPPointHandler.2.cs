/*
 * Takes one decrypted XML request describing a VIP member, checks it, stores the member through a
 * stored procedure and, for members not already known, hands them to U8SaveVipconsumer for an
 * onward save. SaveVipCsmInfo reads six required fields from the first Head/Row element and
 * returns at the first one missing or empty. It then collects optional fields and runs a lookup
 * procedure followed by an insert procedure. Failures come back as an Error envelope holding
 * Base64 UTF-8 text, and success as a bare Data element carrying fintwechatid. The method uses the
 * getms and languageType members of the partial class to get localized error text.
 */
using System;
using System.Data;

using System.Text;

using System.Web;
using System.Xml;
using System.Xml.Serialization;
using System.Data.SqlClient;

using UFIDA.Retail.Utility;
using System.Security.Cryptography;

/// <summary>
/// 会员点数上传和下载
/// </summary>
public partial class VIPPointHandler : WebServiceHandlerBase
{
    /// <summary>
    /// Returns one of two XML shapes. On success it is "&lt;Data fintwechatid='...' /&gt;". On any
    /// handled failure it is
    /// "&lt;WebSeriveResult&gt;&lt;Error&gt;base64&lt;/Error&gt;&lt;/WebSeriveResult&gt;", so a
    /// caller can tell the outcome by the root element. Reads made before the try block can throw
    /// straight out of the method instead of producing an envelope. UEConnectType is not read here;
    /// it is passed on to U8SaveVipconsumer only when the member was not found by the lookup
    /// procedure. queryDecryptXml must already be plain, well-formed XML.
    /// </summary>
    private string SaveVipCsmInfo(string UEConnectType, string queryDecryptXml)
    {

        // LoadXml throws XmlException on malformed text. This call sits before the try block, so a
        // bad document reaches the caller as an exception and not as an Error envelope.
        XmlDocument docTmp = new XmlDocument();
        docTmp.LoadXml(queryDecryptXml);
        // Holds the value returned by U8SaveVipconsumer. It stays an empty string when the member
        // already exists, so on that path the success reply carries fintwechatid=''.
        string fintwechatid = "";
        // The paths start with "/", so they are resolved from the document root and not from
        // DocumentElement. If the Settings node or its Value attribute is absent, the property
        // access throws NullReferenceException. That happens outside the try, so the caller gets
        // the exception rather than an Error envelope.
        string CalteriaUserName = docTmp.DocumentElement.SelectSingleNode("/DRPServices/Service/Settings/Username").Attributes["Value"].Value.ToString();
        string CalteriaPassWord = docTmp.DocumentElement.SelectSingleNode("/DRPServices/Service/Settings/Password").Attributes["Value"].Value.ToString();
        // Same absolute-path pattern as the two reads above. A missing ComMethod node or Value
        // attribute throws before any validation message can be built.
        string ComMethod = docTmp.DocumentElement.SelectSingleNode("/DRPServices/Service/Settings/ComMethod").Attributes["Value"].Value.ToString();

        // SelectSingleNode returns only the first Data element in document order. If there is
        // none, OuterXml on the next line throws NullReferenceException, again outside the try.
        XmlNode xmlBaseDataNode = docTmp.DocumentElement.SelectSingleNode("/DRPServices/Service/RefData/Data");//获取下载的基础数据内容
        string baseDataXml = xmlBaseDataNode.OuterXml;//基础数据 
        // The BaseDataTargetOrgID attribute must exist on the first Data node. Indexing a missing
        // attribute gives null, and reading Value from it throws.
        string STCode = xmlBaseDataNode.Attributes["BaseDataTargetOrgID"].Value.ToString();

        string u6loginxml = "<u OrgID='" + STCode + "' sn='RM'/>";
        UFIDA.U8.DRP.Lib.Business.U8DRP_LoginInfo.LoginInfoC loginInfo = new UFIDA.U8.DRP.Lib.Business.U8DRP_LoginInfo.LoginInfoC();

        // One shared buffer is reused by every validation branch below. Each branch overwrites it
        // and returns at once, so it never carries text from one check into the next.
        string errorMsg = "";
        // From here on, any exception becomes an Error envelope through the catch at the end. This
        // covers a null headNode, XPath lookups, both stored procedure calls and the
        // U8SaveVipconsumer call, so none of them escape as exceptions.
        try
        {
            ///刚刚有增加的会员                     
            XmlNode headNode = docTmp.DocumentElement.SelectSingleNode("/DRPServices/Service/RefData/Data/Head/Row");
            // Only the first Row under Head is taken, so any further rows in the same request are
            // ignored. If the path matches nothing, headNode is null. The first
            // headNode.SelectSingleNode call then throws NullReferenceException, which the catch
            // turns into an Error envelope holding the runtime message.
            XmlNode Xml_fchrvipconsumerid = headNode.SelectSingleNode("fchrvipconsumerid");
            // Each of the six required fields passes the same three gates in order: the child
            // element exists, it has a Value attribute, and that value is not empty. The first
            // failing gate of the first failing field decides the reply. For example, if both the
            // member ID and the store are missing, only the member ID error is returned.
            if (Xml_fchrvipconsumerid == null)
            {
                // getms is asked for localized text by resource key for the current languageType.
                // If it yields null or an empty string, the Chinese literal below is used, so the
                // reply never carries an empty error message.
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_NODEISNULL_VIPCONSUMERID");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "会员ID节点为空，操作失败！";
                }
                // The message is encoded as UTF-8 and then Base64, so the text contains only A–Z,
                // a–z, 0–9, '+', '/' and '='. Quotes, angle brackets or Chinese characters
                // therefore cannot break the envelope. Each Chinese character takes three UTF-8
                // bytes, so a 12-character message becomes 36 bytes and then ceil(36/3)*4 = 48
                // Base64 characters.
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            else if (Xml_fchrvipconsumerid.Attributes["Value"] == null)
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_VALUEATTRIBUTEISNULL_VIPCONSUMERID");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "会员ID节点Value属性为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            // Attributes["Value"] was checked for null just above, so this read cannot throw. This
            // string becomes the key for the existence lookup and the first insert parameter.
            string u8vipconsumerid = Xml_fchrvipconsumerid.Attributes["Value"].Value.ToString();
            // IsNullOrEmpty rejects only "" here. A value made of spaces passes this check and
            // goes to the database as given.
            if (string.IsNullOrEmpty(u8vipconsumerid))
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_VALUEATTRIBUTEISNULL_VIPCONSUMERID");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "会员ID节点Value属性为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }

            // The account ID is the second required field. It ends up as the last insert
            // parameter, @fchrAccountID at index 84, and is also passed to U8SaveVipconsumer.
            XmlNode Xml_fchrAccountID = headNode.SelectSingleNode("fchrAccountID");
            if (Xml_fchrAccountID == null)
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_NODEISNULL_ACCOUNTID");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "机构ID节点为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            else if (Xml_fchrAccountID.Attributes["Value"] == null)
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_VALUEATTRIBUTEISNULL_ACCOUNTID");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "机构ID节点Value属性为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            // Read only after both null checks have passed, so the Value access is safe from a
            // missing attribute.
            string fchrAccountID = Xml_fchrAccountID.Attributes["Value"].Value.ToString();
            if (string.IsNullOrEmpty(fchrAccountID))
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_VALUEATTRIBUTEISNULL_ACCOUNTID");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "机构ID节点Value属性为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }

            // Member name is the third required field. It is sent as NVarChar at index 1, one of
            // only two insert parameters declared as Unicode text.
            XmlNode Xml_fnarconsumername = headNode.SelectSingleNode("fnarconsumername");
            if (Xml_fnarconsumername == null)
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_NODEISNULL_VIPCONSUMERNAME");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "会员名称节点为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            else if (Xml_fnarconsumername.Attributes["Value"] == null)
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_VALUEATTRIBUTEISNULL_VIPCONSUMERNAME");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "会员名称节点Value属性为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            // An empty name attribute is rejected by the check below with the same message as a
            // missing Value attribute.
            string fnarconsumername = Xml_fnarconsumername.Attributes["Value"].Value.ToString();
            if (string.IsNullOrEmpty(fnarconsumername))
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_VALUEATTRIBUTEISNULL_VIPCONSUMERNAME");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "会员名称节点Value属性为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            // Card class ID is required. It is passed at index 3 without any check against known
            // classes here, so an unknown ID only fails if the stored procedure rejects it.
            XmlNode Xml_fchrVIPCardClassID = headNode.SelectSingleNode("fchrVIPCardClassID");
            if (Xml_fchrVIPCardClassID == null)
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_NODEISNULL_VIPCLASSID");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "会员级别节点为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            else if (Xml_fchrVIPCardClassID.Attributes["Value"] == null)
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_VALUEATTRIBUTEISNULL_VIPCLASSID");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "会员级别节点Value属性为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            // Copied as text. No format or length is checked in this method.
            string fchrVIPCardClassID = Xml_fchrVIPCardClassID.Attributes["Value"].Value.ToString();
            if (string.IsNullOrEmpty(fchrVIPCardClassID))
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_VALUEATTRIBUTEISNULL_VIPCLASSID");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "会员级别节点Value属性为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }

            // Apply time is required but kept as a raw string and sent as VarChar. Nothing here
            // parses or checks its date format, so any non-empty text passes this method.
            XmlNode Xml_fdtmApplyTime = headNode.SelectSingleNode("fdtmApplyTime");
            if (Xml_fdtmApplyTime == null)
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_NODEISNULL_APPLYTIME");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "申请日期节点为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            else if (Xml_fdtmApplyTime.Attributes["Value"] == null)
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_VALUEATTRIBUTEISNULL_APPLYTIME");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "申请日期节点Value属性为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            // The value is taken verbatim. An unparsable date is left for the stored procedure to
            // handle.
            string fdtmApplyTime = Xml_fdtmApplyTime.Attributes["Value"].Value.ToString();
            if (string.IsNullOrEmpty(fdtmApplyTime))
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_VALUEATTRIBUTEISNULL_APPLYTIME");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "申请日期节点Value属性为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }

            // The owning store is the last required field. Besides going into the insert at index
            // 5, it is passed to U8SaveVipconsumer when the member is new.
            XmlNode Xml_fchrDigStore = headNode.SelectSingleNode("fchrDigStore");
            if (Xml_fchrDigStore == null)
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_NODEISNULL_STOREID");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "归属门店节点为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            else if (Xml_fchrDigStore.Attributes["Value"] == null)
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_VALUEATTRIBUTEISNULL_STOREID");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "归属门店节点Value属性为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            // After this check all six required values are known to be non-empty strings.
            string fchrDigStore = Xml_fchrDigStore.Attributes["Value"].Value.ToString();
            if (string.IsNullOrEmpty(fchrDigStore))
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_VALUEATTRIBUTEISNULL_STOREID");
                if (String.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "归属门店节点Value属性为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }


            ///以下内容不需要验证
            string fnarconsumercode = "";//会员编号
            // For the optional fields below, a missing element or a missing Value attribute leaves
            // the default in place, while a present but empty attribute sets the field to "".
            // Nothing in this section returns an error.
            XmlNode Xml_fnarconsumercode = headNode.SelectSingleNode("fnarconsumercode");
            if ((Xml_fnarconsumercode) != null && (Xml_fnarconsumercode.Attributes["Value"] != null))
            {
                fnarconsumercode = Xml_fnarconsumercode.Attributes["Value"].Value.ToString();
            }

            XmlNode Xml_fintAllOrg = headNode.SelectSingleNode("fintAllOrg");
            if ((Xml_fintAllOrg) != null && (Xml_fintAllOrg.Attributes["Value"] != null))
            {
                string fintAllOrg = Xml_fintAllOrg.Attributes["Value"].Value.ToString();
            }

            // Card number defaults to an empty string, not null. So when the element is absent, an
            // empty string is still sent at index 6.
            string fchrVIPCode = "";//卡号
            XmlNode Xml_fchrVIPCode = headNode.SelectSingleNode("fchrVIPCode");
            if ((Xml_fchrVIPCode) != null && (Xml_fchrVIPCode.Attributes["Value"] != null))
            {
                fchrVIPCode = Xml_fchrVIPCode.Attributes["Value"].Value.ToString();
            }

            // Like the card number, this defaults to "" and is sent at index 7 even when the node
            // is absent.
            string fchrElectVipID = "";
            XmlNode Xml_fchrElectVipID = headNode.SelectSingleNode("fchrElectVipID");
            if ((Xml_fchrElectVipID) != null && (Xml_fchrElectVipID.Attributes["Value"] != null))
            {
                fchrElectVipID = Xml_fchrElectVipID.Attributes["Value"].Value.ToString();
            }

            // Defaults to "" and goes to @fchrWXCode at index 8.
            string fchrWXCode = "";
            XmlNode Xml_fchrWXCode = headNode.SelectSingleNode("fchrWXCode");
            if ((Xml_fchrWXCode) != null && (Xml_fchrWXCode.Attributes["Value"] != null))
            {
                fchrWXCode = Xml_fchrWXCode.Attributes["Value"].Value.ToString();
            }

            // The end date is read from the fdtmEnd element but is sent to the stored procedure as
            // @fdtmStop at index 69. A rename on either side has to keep this pairing.
            string fdtmEnd = "";
            XmlNode Xml_fdtmEnd = headNode.SelectSingleNode("fdtmEnd ");
            if ((Xml_fdtmEnd) != null && (Xml_fdtmEnd.Attributes["Value"] != null))
            {
                fdtmEnd = Xml_fdtmEnd.Attributes["Value"].Value.ToString();
            }
            // From here the optional fields default to null rather than "". A null
            // SqlParameter.Value is not sent as SQL NULL by ADO.NET; that would need DBNull.Value.
            // So absent fields reach the procedure differently from the "" defaults above.
            string fchrVIPCusDefine1 = null;
            XmlNode Xml_fchrVIPCusDefine1 = headNode.SelectSingleNode("fchrVIPCusDefine1");
            if ((Xml_fchrVIPCusDefine1) != null && (Xml_fchrVIPCusDefine1.Attributes["Value"] != null))
            {
                // The same read pattern is used for fchrVIPCusDefine1 through fchrVIPCusDefine60.
                // Field n is later written to sqlparam[8 + n], so fchrVIPCusDefine1 lands at index
                // 9.
                fchrVIPCusDefine1 = Xml_fchrVIPCusDefine1.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine2 = null;
            XmlNode Xml_fchrVIPCusDefine2 = headNode.SelectSingleNode("fchrVIPCusDefine2");
            if ((Xml_fchrVIPCusDefine2) != null && (Xml_fchrVIPCusDefine2.Attributes["Value"] != null))
            {
                fchrVIPCusDefine2 = Xml_fchrVIPCusDefine2.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine3 = null;
            XmlNode Xml_fchrVIPCusDefine3 = headNode.SelectSingleNode("fchrVIPCusDefine3");
            if ((Xml_fchrVIPCusDefine3) != null && (Xml_fchrVIPCusDefine3.Attributes["Value"] != null))
            {
                fchrVIPCusDefine3 = Xml_fchrVIPCusDefine3.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine4 = null;
            XmlNode Xml_fchrVIPCusDefine4 = headNode.SelectSingleNode("fchrVIPCusDefine4");
            if ((Xml_fchrVIPCusDefine4) != null && (Xml_fchrVIPCusDefine4.Attributes["Value"] != null))
            {
                fchrVIPCusDefine4 = Xml_fchrVIPCusDefine4.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine5 = null;
            XmlNode Xml_fchrVIPCusDefine5 = headNode.SelectSingleNode("fchrVIPCusDefine5");
            if ((Xml_fchrVIPCusDefine5) != null && (Xml_fchrVIPCusDefine5.Attributes["Value"] != null))
            {
                fchrVIPCusDefine5 = Xml_fchrVIPCusDefine5.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine6 = null;
            XmlNode Xml_fchrVIPCusDefine6 = headNode.SelectSingleNode("fchrVIPCusDefine6");
            if ((Xml_fchrVIPCusDefine6) != null && (Xml_fchrVIPCusDefine6.Attributes["Value"] != null))
            {
                fchrVIPCusDefine6 = Xml_fchrVIPCusDefine6.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine7 = null;
            XmlNode Xml_fchrVIPCusDefine7 = headNode.SelectSingleNode("fchrVIPCusDefine7");
            if ((Xml_fchrVIPCusDefine7) != null && (Xml_fchrVIPCusDefine7.Attributes["Value"] != null))
            {
                fchrVIPCusDefine7 = Xml_fchrVIPCusDefine7.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine8 = null;
            XmlNode Xml_fchrVIPCusDefine8 = headNode.SelectSingleNode("fchrVIPCusDefine8");
            if ((Xml_fchrVIPCusDefine8) != null && (Xml_fchrVIPCusDefine8.Attributes["Value"] != null))
            {
                fchrVIPCusDefine8 = Xml_fchrVIPCusDefine8.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine9 = null;
            XmlNode Xml_fchrVIPCusDefine9 = headNode.SelectSingleNode("fchrVIPCusDefine9");
            if ((Xml_fchrVIPCusDefine9) != null && (Xml_fchrVIPCusDefine9.Attributes["Value"] != null))
            {
                fchrVIPCusDefine9 = Xml_fchrVIPCusDefine9.Attributes["Value"].Value.ToString();
            }
            // Worked mapping for the custom fields: fchrVIPCusDefine10 goes to sqlparam[18] and is
            // named @fchrVIPCusDefine10 there. A value found in the XML replaces the null default;
            // an absent one keeps it.
            string fchrVIPCusDefine10 = null;
            XmlNode Xml_fchrVIPCusDefine10 = headNode.SelectSingleNode("fchrVIPCusDefine10");
            if ((Xml_fchrVIPCusDefine10) != null && (Xml_fchrVIPCusDefine10.Attributes["Value"] != null))
            {
                fchrVIPCusDefine10 = Xml_fchrVIPCusDefine10.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine11 = null;
            XmlNode Xml_fchrVIPCusDefine11 = headNode.SelectSingleNode("fchrVIPCusDefine11");
            if ((Xml_fchrVIPCusDefine11) != null && (Xml_fchrVIPCusDefine11.Attributes["Value"] != null))
            {
                fchrVIPCusDefine11 = Xml_fchrVIPCusDefine11.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine12 = null;
            XmlNode Xml_fchrVIPCusDefine12 = headNode.SelectSingleNode("fchrVIPCusDefine12");
            if ((Xml_fchrVIPCusDefine12) != null && (Xml_fchrVIPCusDefine12.Attributes["Value"] != null))
            {
                fchrVIPCusDefine12 = Xml_fchrVIPCusDefine12.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine13 = null;
            XmlNode Xml_fchrVIPCusDefine13 = headNode.SelectSingleNode("fchrVIPCusDefine13");
            if ((Xml_fchrVIPCusDefine13) != null && (Xml_fchrVIPCusDefine13.Attributes["Value"] != null))
            {
                fchrVIPCusDefine13 = Xml_fchrVIPCusDefine13.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine14 = null;
            XmlNode Xml_fchrVIPCusDefine14 = headNode.SelectSingleNode("fchrVIPCusDefine14");
            if ((Xml_fchrVIPCusDefine14) != null && (Xml_fchrVIPCusDefine14.Attributes["Value"] != null))
            {
                fchrVIPCusDefine14 = Xml_fchrVIPCusDefine14.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine15 = null;
            XmlNode Xml_fchrVIPCusDefine15 = headNode.SelectSingleNode("fchrVIPCusDefine15");
            if ((Xml_fchrVIPCusDefine15) != null && (Xml_fchrVIPCusDefine15.Attributes["Value"] != null))
            {
                fchrVIPCusDefine15 = Xml_fchrVIPCusDefine15.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine16 = null;
            XmlNode Xml_fchrVIPCusDefine16 = headNode.SelectSingleNode("fchrVIPCusDefine16");
            if ((Xml_fchrVIPCusDefine16) != null && (Xml_fchrVIPCusDefine16.Attributes["Value"] != null))
            {
                fchrVIPCusDefine16 = Xml_fchrVIPCusDefine16.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine17 = null;
            XmlNode Xml_fchrVIPCusDefine17 = headNode.SelectSingleNode("fchrVIPCusDefine17");
            if ((Xml_fchrVIPCusDefine17) != null && (Xml_fchrVIPCusDefine17.Attributes["Value"] != null))
            {
                fchrVIPCusDefine17 = Xml_fchrVIPCusDefine17.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine18 = null;
            XmlNode Xml_fchrVIPCusDefine18 = headNode.SelectSingleNode("fchrVIPCusDefine18");
            if ((Xml_fchrVIPCusDefine18) != null && (Xml_fchrVIPCusDefine18.Attributes["Value"] != null))
            {
                fchrVIPCusDefine18 = Xml_fchrVIPCusDefine18.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine19 = null;
            XmlNode Xml_fchrVIPCusDefine19 = headNode.SelectSingleNode("fchrVIPCusDefine19");
            if ((Xml_fchrVIPCusDefine19) != null && (Xml_fchrVIPCusDefine19.Attributes["Value"] != null))
            {
                fchrVIPCusDefine19 = Xml_fchrVIPCusDefine19.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine20 = null;
            XmlNode Xml_fchrVIPCusDefine20 = headNode.SelectSingleNode("fchrVIPCusDefine20");
            if ((Xml_fchrVIPCusDefine20) != null && (Xml_fchrVIPCusDefine20.Attributes["Value"] != null))
            {
                fchrVIPCusDefine20 = Xml_fchrVIPCusDefine20.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine21 = null;
            XmlNode Xml_fchrVIPCusDefine21 = headNode.SelectSingleNode("fchrVIPCusDefine21");
            if ((Xml_fchrVIPCusDefine21) != null && (Xml_fchrVIPCusDefine21.Attributes["Value"] != null))
            {
                fchrVIPCusDefine21 = Xml_fchrVIPCusDefine21.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine22 = null;
            XmlNode Xml_fchrVIPCusDefine22 = headNode.SelectSingleNode("fchrVIPCusDefine22");
            if ((Xml_fchrVIPCusDefine22) != null && (Xml_fchrVIPCusDefine22.Attributes["Value"] != null))
            {
                fchrVIPCusDefine22 = Xml_fchrVIPCusDefine22.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine23 = null;
            XmlNode Xml_fchrVIPCusDefine23 = headNode.SelectSingleNode("fchrVIPCusDefine23");
            if ((Xml_fchrVIPCusDefine23) != null && (Xml_fchrVIPCusDefine23.Attributes["Value"] != null))
            {
                fchrVIPCusDefine23 = Xml_fchrVIPCusDefine23.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine24 = null;
            XmlNode Xml_fchrVIPCusDefine24 = headNode.SelectSingleNode("fchrVIPCusDefine24");
            if ((Xml_fchrVIPCusDefine24) != null && (Xml_fchrVIPCusDefine24.Attributes["Value"] != null))
            {
                fchrVIPCusDefine24 = Xml_fchrVIPCusDefine24.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine25 = null;
            XmlNode Xml_fchrVIPCusDefine25 = headNode.SelectSingleNode("fchrVIPCusDefine25");
            if ((Xml_fchrVIPCusDefine25) != null && (Xml_fchrVIPCusDefine25.Attributes["Value"] != null))
            {
                fchrVIPCusDefine25 = Xml_fchrVIPCusDefine25.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine26 = null;
            XmlNode Xml_fchrVIPCusDefine26 = headNode.SelectSingleNode("fchrVIPCusDefine26");
            if ((Xml_fchrVIPCusDefine26) != null && (Xml_fchrVIPCusDefine26.Attributes["Value"] != null))
            {
                fchrVIPCusDefine26 = Xml_fchrVIPCusDefine26.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine27 = null;
            XmlNode Xml_fchrVIPCusDefine27 = headNode.SelectSingleNode("fchrVIPCusDefine27");
            if ((Xml_fchrVIPCusDefine27) != null && (Xml_fchrVIPCusDefine27.Attributes["Value"] != null))
            {
                fchrVIPCusDefine27 = Xml_fchrVIPCusDefine27.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine28 = null;
            XmlNode Xml_fchrVIPCusDefine28 = headNode.SelectSingleNode("fchrVIPCusDefine28");
            if ((Xml_fchrVIPCusDefine28) != null && (Xml_fchrVIPCusDefine28.Attributes["Value"] != null))
            {
                fchrVIPCusDefine28 = Xml_fchrVIPCusDefine28.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine29 = null;
            XmlNode Xml_fchrVIPCusDefine29 = headNode.SelectSingleNode("fchrVIPCusDefine29");
            if ((Xml_fchrVIPCusDefine29) != null && (Xml_fchrVIPCusDefine29.Attributes["Value"] != null))
            {
                fchrVIPCusDefine29 = Xml_fchrVIPCusDefine29.Attributes["Value"].Value.ToString();
            }
            // Custom field 30 maps to sqlparam[38]. The element name, the local variable and the
            // parameter name all share the same suffix, which keeps the block and the parameter
            // list in step.
            string fchrVIPCusDefine30 = null;
            XmlNode Xml_fchrVIPCusDefine30 = headNode.SelectSingleNode("fchrVIPCusDefine30");
            if ((Xml_fchrVIPCusDefine30) != null && (Xml_fchrVIPCusDefine30.Attributes["Value"] != null))
            {
                fchrVIPCusDefine30 = Xml_fchrVIPCusDefine30.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine31 = null;
            XmlNode Xml_fchrVIPCusDefine31 = headNode.SelectSingleNode("fchrVIPCusDefine31");
            if ((Xml_fchrVIPCusDefine31) != null && (Xml_fchrVIPCusDefine31.Attributes["Value"] != null))
            {
                fchrVIPCusDefine31 = Xml_fchrVIPCusDefine31.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine32 = null;
            XmlNode Xml_fchrVIPCusDefine32 = headNode.SelectSingleNode("fchrVIPCusDefine32");
            if ((Xml_fchrVIPCusDefine32) != null && (Xml_fchrVIPCusDefine32.Attributes["Value"] != null))
            {
                fchrVIPCusDefine32 = Xml_fchrVIPCusDefine32.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine33 = null;
            XmlNode Xml_fchrVIPCusDefine33 = headNode.SelectSingleNode("fchrVIPCusDefine33");
            if ((Xml_fchrVIPCusDefine33) != null && (Xml_fchrVIPCusDefine33.Attributes["Value"] != null))
            {
                fchrVIPCusDefine33 = Xml_fchrVIPCusDefine33.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine34 = null;
            XmlNode Xml_fchrVIPCusDefine34 = headNode.SelectSingleNode("fchrVIPCusDefine34");
            if ((Xml_fchrVIPCusDefine34) != null && (Xml_fchrVIPCusDefine34.Attributes["Value"] != null))
            {
                fchrVIPCusDefine34 = Xml_fchrVIPCusDefine34.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine35 = null;
            XmlNode Xml_fchrVIPCusDefine35 = headNode.SelectSingleNode("fchrVIPCusDefine35");
            if ((Xml_fchrVIPCusDefine35) != null && (Xml_fchrVIPCusDefine35.Attributes["Value"] != null))
            {
                fchrVIPCusDefine35 = Xml_fchrVIPCusDefine35.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine36 = null;
            XmlNode Xml_fchrVIPCusDefine36 = headNode.SelectSingleNode("fchrVIPCusDefine36");
            if ((Xml_fchrVIPCusDefine36) != null && (Xml_fchrVIPCusDefine36.Attributes["Value"] != null))
            {
                fchrVIPCusDefine36 = Xml_fchrVIPCusDefine36.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine37 = null;
            XmlNode Xml_fchrVIPCusDefine37 = headNode.SelectSingleNode("fchrVIPCusDefine37");
            if ((Xml_fchrVIPCusDefine37) != null && (Xml_fchrVIPCusDefine37.Attributes["Value"] != null))
            {
                fchrVIPCusDefine37 = Xml_fchrVIPCusDefine37.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine38 = null;
            XmlNode Xml_fchrVIPCusDefine38 = headNode.SelectSingleNode("fchrVIPCusDefine38");
            if ((Xml_fchrVIPCusDefine38) != null && (Xml_fchrVIPCusDefine38.Attributes["Value"] != null))
            {
                fchrVIPCusDefine38 = Xml_fchrVIPCusDefine38.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine39 = null;
            XmlNode Xml_fchrVIPCusDefine39 = headNode.SelectSingleNode("fchrVIPCusDefine39");
            if ((Xml_fchrVIPCusDefine39) != null && (Xml_fchrVIPCusDefine39.Attributes["Value"] != null))
            {
                fchrVIPCusDefine39 = Xml_fchrVIPCusDefine39.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine40 = null;
            XmlNode Xml_fchrVIPCusDefine40 = headNode.SelectSingleNode("fchrVIPCusDefine40");
            if ((Xml_fchrVIPCusDefine40) != null && (Xml_fchrVIPCusDefine40.Attributes["Value"] != null))
            {
                fchrVIPCusDefine40 = Xml_fchrVIPCusDefine40.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine41 = null;
            XmlNode Xml_fchrVIPCusDefine41 = headNode.SelectSingleNode("fchrVIPCusDefine41");
            if ((Xml_fchrVIPCusDefine41) != null && (Xml_fchrVIPCusDefine41.Attributes["Value"] != null))
            {
                fchrVIPCusDefine41 = Xml_fchrVIPCusDefine41.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine42 = null;
            XmlNode Xml_fchrVIPCusDefine42 = headNode.SelectSingleNode("fchrVIPCusDefine42");
            if ((Xml_fchrVIPCusDefine42) != null && (Xml_fchrVIPCusDefine42.Attributes["Value"] != null))
            {
                fchrVIPCusDefine42 = Xml_fchrVIPCusDefine42.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine43 = null;
            XmlNode Xml_fchrVIPCusDefine43 = headNode.SelectSingleNode("fchrVIPCusDefine43");
            if ((Xml_fchrVIPCusDefine43) != null && (Xml_fchrVIPCusDefine43.Attributes["Value"] != null))
            {
                fchrVIPCusDefine43 = Xml_fchrVIPCusDefine43.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine44 = null;
            XmlNode Xml_fchrVIPCusDefine44 = headNode.SelectSingleNode("fchrVIPCusDefine44");
            if ((Xml_fchrVIPCusDefine44) != null && (Xml_fchrVIPCusDefine44.Attributes["Value"] != null))
            {
                fchrVIPCusDefine44 = Xml_fchrVIPCusDefine44.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine45 = null;
            XmlNode Xml_fchrVIPCusDefine45 = headNode.SelectSingleNode("fchrVIPCusDefine45");
            if ((Xml_fchrVIPCusDefine45) != null && (Xml_fchrVIPCusDefine45.Attributes["Value"] != null))
            {
                fchrVIPCusDefine45 = Xml_fchrVIPCusDefine45.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine46 = null;
            XmlNode Xml_fchrVIPCusDefine46 = headNode.SelectSingleNode("fchrVIPCusDefine46");
            if ((Xml_fchrVIPCusDefine46) != null && (Xml_fchrVIPCusDefine46.Attributes["Value"] != null))
            {
                fchrVIPCusDefine46 = Xml_fchrVIPCusDefine46.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine47 = null;
            XmlNode Xml_fchrVIPCusDefine47 = headNode.SelectSingleNode("fchrVIPCusDefine47");
            if ((Xml_fchrVIPCusDefine47) != null && (Xml_fchrVIPCusDefine47.Attributes["Value"] != null))
            {
                fchrVIPCusDefine47 = Xml_fchrVIPCusDefine47.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine48 = null;
            XmlNode Xml_fchrVIPCusDefine48 = headNode.SelectSingleNode("fchrVIPCusDefine48");
            if ((Xml_fchrVIPCusDefine48) != null && (Xml_fchrVIPCusDefine48.Attributes["Value"] != null))
            {
                fchrVIPCusDefine48 = Xml_fchrVIPCusDefine48.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine49 = null;
            XmlNode Xml_fchrVIPCusDefine49 = headNode.SelectSingleNode("fchrVIPCusDefine49");
            if ((Xml_fchrVIPCusDefine49) != null && (Xml_fchrVIPCusDefine49.Attributes["Value"] != null))
            {
                fchrVIPCusDefine49 = Xml_fchrVIPCusDefine49.Attributes["Value"].Value.ToString();
            }
            // Custom field 50 maps to sqlparam[58]. An element with an empty Value attribute
            // stores "" here, which differs from the null kept when the element is missing.
            string fchrVIPCusDefine50 = null;
            XmlNode Xml_fchrVIPCusDefine50 = headNode.SelectSingleNode("fchrVIPCusDefine50");
            if ((Xml_fchrVIPCusDefine50) != null && (Xml_fchrVIPCusDefine50.Attributes["Value"] != null))
            {
                fchrVIPCusDefine50 = Xml_fchrVIPCusDefine50.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine51 = null;
            XmlNode Xml_fchrVIPCusDefine51 = headNode.SelectSingleNode("fchrVIPCusDefine51");
            if ((Xml_fchrVIPCusDefine51) != null && (Xml_fchrVIPCusDefine51.Attributes["Value"] != null))
            {
                fchrVIPCusDefine51 = Xml_fchrVIPCusDefine51.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine52 = null;
            XmlNode Xml_fchrVIPCusDefine52 = headNode.SelectSingleNode("fchrVIPCusDefine52");
            if ((Xml_fchrVIPCusDefine52) != null && (Xml_fchrVIPCusDefine52.Attributes["Value"] != null))
            {
                fchrVIPCusDefine52 = Xml_fchrVIPCusDefine52.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine53 = null;
            XmlNode Xml_fchrVIPCusDefine53 = headNode.SelectSingleNode("fchrVIPCusDefine53");
            if ((Xml_fchrVIPCusDefine53) != null && (Xml_fchrVIPCusDefine53.Attributes["Value"] != null))
            {
                fchrVIPCusDefine53 = Xml_fchrVIPCusDefine53.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine54 = null;
            XmlNode Xml_fchrVIPCusDefine54 = headNode.SelectSingleNode("fchrVIPCusDefine54");
            if ((Xml_fchrVIPCusDefine54) != null && (Xml_fchrVIPCusDefine54.Attributes["Value"] != null))
            {
                fchrVIPCusDefine54 = Xml_fchrVIPCusDefine54.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine55 = null;
            XmlNode Xml_fchrVIPCusDefine55 = headNode.SelectSingleNode("fchrVIPCusDefine55");
            if ((Xml_fchrVIPCusDefine55) != null && (Xml_fchrVIPCusDefine55.Attributes["Value"] != null))
            {
                fchrVIPCusDefine55 = Xml_fchrVIPCusDefine55.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine56 = null;
            XmlNode Xml_fchrVIPCusDefine56 = headNode.SelectSingleNode("fchrVIPCusDefine56");
            if ((Xml_fchrVIPCusDefine56) != null && (Xml_fchrVIPCusDefine56.Attributes["Value"] != null))
            {
                fchrVIPCusDefine56 = Xml_fchrVIPCusDefine56.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine57 = null;
            XmlNode Xml_fchrVIPCusDefine57 = headNode.SelectSingleNode("fchrVIPCusDefine57");
            if ((Xml_fchrVIPCusDefine57) != null && (Xml_fchrVIPCusDefine57.Attributes["Value"] != null))
            {
                fchrVIPCusDefine57 = Xml_fchrVIPCusDefine57.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine58 = null;
            XmlNode Xml_fchrVIPCusDefine58 = headNode.SelectSingleNode("fchrVIPCusDefine58");
            if ((Xml_fchrVIPCusDefine58) != null && (Xml_fchrVIPCusDefine58.Attributes["Value"] != null))
            {
                fchrVIPCusDefine58 = Xml_fchrVIPCusDefine58.Attributes["Value"].Value.ToString();
            }
            string fchrVIPCusDefine59 = null;
            XmlNode Xml_fchrVIPCusDefine59 = headNode.SelectSingleNode("fchrVIPCusDefine59");
            if ((Xml_fchrVIPCusDefine59) != null && (Xml_fchrVIPCusDefine59.Attributes["Value"] != null))
            {
                fchrVIPCusDefine59 = Xml_fchrVIPCusDefine59.Attributes["Value"].Value.ToString();
            }
            // The last custom field, 60, maps to sqlparam[68]. That is the final index of the
            // custom range before @fdtmStop at index 69.
            string fchrVIPCusDefine60 = null;
            XmlNode Xml_fchrVIPCusDefine60 = headNode.SelectSingleNode("fchrVIPCusDefine60");
            if ((Xml_fchrVIPCusDefine60) != null && (Xml_fchrVIPCusDefine60.Attributes["Value"] != null))
            {
                fchrVIPCusDefine60 = Xml_fchrVIPCusDefine60.Attributes["Value"].Value.ToString();
            }
            // These fields fill the parameters from index 70 on. Each defaults to null and is
            // filled only when its element carries a Value attribute.
            string fchrElectVipName = null;
            XmlNode Xml_fchrElectVipName = headNode.SelectSingleNode("fchrElectVipName");
            if ((Xml_fchrElectVipName) != null && (Xml_fchrElectVipName.Attributes["Value"] != null))
            {
                fchrElectVipName = Xml_fchrElectVipName.Attributes["Value"].Value.ToString();
            }
            // Taken as a string despite its prefix. No parsing is done, so any text is passed on
            // at index 71.
            string fdtmElectCount = null;
            XmlNode Xml_fdtmElectCount = headNode.SelectSingleNode("fdtmElectCount");
            if ((Xml_fdtmElectCount) != null && (Xml_fdtmElectCount.Attributes["Value"] != null))
            {
                fdtmElectCount = Xml_fdtmElectCount.Attributes["Value"].Value.ToString();
            }
            // Xml_fnarsex is declared here and then reused as the lookup variable for every
            // following field. Each reassignment replaces the previous node, so the null checks
            // after each lookup are what keep one field's value from being read as another's.
            string fnarsex = null;
            XmlNode Xml_fnarsex = headNode.SelectSingleNode("fnarsex");
            if ((Xml_fnarsex) != null && (Xml_fnarsex.Attributes["Value"] != null))
            {
                fnarsex = Xml_fnarsex.Attributes["Value"].Value.ToString();
            }
            // The birthday year, month and day stay strings and are not range-checked. A month of
            // "13" is passed unchanged at index 74.
            string fintBirthdayYear = null;
            // The node variable now points at the fintBirthdayYear element, or is null if that
            // element is absent. The sex value already copied into fnarsex is not affected.
            Xml_fnarsex = headNode.SelectSingleNode("fintBirthdayYear");
            if ((Xml_fnarsex) != null && (Xml_fnarsex.Attributes["Value"] != null))
            {
                fintBirthdayYear = Xml_fnarsex.Attributes["Value"].Value.ToString();
            }
            string fintBirthdayMonth = null;
            Xml_fnarsex = headNode.SelectSingleNode("fintBirthdayMonth");
            if ((Xml_fnarsex) != null && (Xml_fnarsex.Attributes["Value"] != null))
            {
                fintBirthdayMonth = Xml_fnarsex.Attributes["Value"].Value.ToString();
            }
            string fintBirthdayDay = null;
            Xml_fnarsex = headNode.SelectSingleNode("fintBirthdayDay");
            if ((Xml_fnarsex) != null && (Xml_fnarsex.Attributes["Value"] != null))
            {
                fintBirthdayDay = Xml_fnarsex.Attributes["Value"].Value.ToString();
            }
            // Certificate type and code fill indexes 76 and 77. Neither is checked for format
            // here.
            string fnarcertificatetype = null;
            Xml_fnarsex = headNode.SelectSingleNode("fnarcertificatetype");
            if ((Xml_fnarsex) != null && (Xml_fnarsex.Attributes["Value"] != null))
            {
                fnarcertificatetype = Xml_fnarsex.Attributes["Value"].Value.ToString();
            }
            string fnarcertificatecode = null;
            Xml_fnarsex = headNode.SelectSingleNode("fnarcertificatecode");
            if ((Xml_fnarsex) != null && (Xml_fnarsex.Attributes["Value"] != null))
            {
                fnarcertificatecode = Xml_fnarsex.Attributes["Value"].Value.ToString();
            }
            // Phone and mobile numbers go to indexes 78 and 79 as plain text without any format
            // check.
            string fnarphone = null;
            Xml_fnarsex = headNode.SelectSingleNode("fnarphone");
            if ((Xml_fnarsex) != null && (Xml_fnarsex.Attributes["Value"] != null))
            {
                fnarphone = Xml_fnarsex.Attributes["Value"].Value.ToString();
            }
            string fnarmobilephone = null;
            Xml_fnarsex = headNode.SelectSingleNode("fnarmobilephone");
            if ((Xml_fnarsex) != null && (Xml_fnarsex.Attributes["Value"] != null))
            {
                fnarmobilephone = Xml_fnarsex.Attributes["Value"].Value.ToString();
            }
            Xml_fnarsex = headNode.SelectSingleNode("fchrWXCode");
            if ((Xml_fnarsex) != null && (Xml_fnarsex.Attributes["Value"] != null))
            {
                string fchrWXCode1 = Xml_fnarsex.Attributes["Value"].Value.ToString();
            }
            // Email fills index 80 and is not validated here.
            string fnaremail = null;
            Xml_fnarsex = headNode.SelectSingleNode("fnaremail");
            if ((Xml_fnarsex) != null && (Xml_fnarsex.Attributes["Value"] != null))
            {
                fnaremail = Xml_fnarsex.Attributes["Value"].Value.ToString();
            }
            string fnaraddress = null;
            Xml_fnarsex = headNode.SelectSingleNode("fnaraddress");
            if ((Xml_fnarsex) != null && (Xml_fnarsex.Attributes["Value"] != null))
            {
                fnaraddress = Xml_fnarsex.Attributes["Value"].Value.ToString();
            }
            // Address and postal code fill indexes 81 and 82.
            string fnarpostalcode = null;
            Xml_fnarsex = headNode.SelectSingleNode("fnarpostalcode");
            if ((Xml_fnarsex) != null && (Xml_fnarsex.Attributes["Value"] != null))
            {
                fnarpostalcode = Xml_fnarsex.Attributes["Value"].Value.ToString();
            }
            // The last optional field, index 83. It is the final value read from the XML before
            // the database calls.
            string fchrTransactor = null;
            Xml_fnarsex = headNode.SelectSingleNode("fchrTransactor");
            if ((Xml_fnarsex) != null && (Xml_fnarsex.Attributes["Value"] != null))
            {
                fchrTransactor = Xml_fnarsex.Attributes["Value"].Value.ToString();
            }
            ///先判断是否存在该会员
            SqlParameter[] sqlparam = new SqlParameter[] { 
                    new SqlParameter("@fchrVIPConsumerID", SqlDbType.VarChar)};
            // The existence lookup runs before the insert procedure, so vipResultDs reflects the
            // state before this request writes anything. If both procedures touch the same data,
            // moving this call after the insert would change what the check at the end of the try
            // sees.
            sqlparam[0].Value = u8vipconsumerid;
            // The returned DataSet is kept only to decide whether to call U8SaveVipconsumer after
            // the insert. The insert itself runs whatever this lookup returns.
            DataSet vipResultDs = DatabaseUtility.RunProcRDset("procGetInsertU8VipConsumer", sqlparam);

            // The position of each parameter matters because values are assigned by index below.
            // There are 85 entries, indexes 0 through 84, and inserting or removing one shifts
            // every later assignment. @fnarconsumername and @fnarconsumercode are NVarChar; all
            // others are VarChar. The trailing comment on each line gives the column size, but no
            // Size is set on the parameters themselves.
            sqlparam = new SqlParameter[] {
                                            new SqlParameter("@fchrvipconsumerid", SqlDbType.VarChar),//53,VARCHAR,N,PK,会员账户编号
                                            new SqlParameter("@fnarconsumername", SqlDbType.NVarChar),//30,VARCHAR,Y,会员名称
                                            new SqlParameter("@fnarconsumercode", SqlDbType.NVarChar),//20,VARCHAR,Y,会员编号
                                            new SqlParameter("@fchrVIPCardClassID", SqlDbType.VarChar),//2,VARCHAR,N,会员级别ID
                                            new SqlParameter("@fdtmApplyTime", SqlDbType.VarChar),//30,VARCHAR,Y,申请日期
                                            new SqlParameter("@fchrDigStore", SqlDbType.VarChar),//30,VARCHAR,Y,归属门店
                                            new SqlParameter("@fchrVIPCode", SqlDbType.VarChar),//30,VARCHAR,Y,会员卡号
                                            new SqlParameter("@fchrElectVipID", SqlDbType.VarChar),//30,VARCHAR,Y,电商会员ID
                                            new SqlParameter("@fchrWXCode", SqlDbType.VarChar),//30,VARCHAR,Y,微信会员账号
            
                                                
            
                                            new SqlParameter("@fchrVIPCusDefine1", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项1
                                            new SqlParameter("@fchrVIPCusDefine2", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项2、
                                            new SqlParameter("@fchrVIPCusDefine3", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项3
                                            new SqlParameter("@fchrVIPCusDefine4", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项4
                                            new SqlParameter("@fchrVIPCusDefine5", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项5
                                            new SqlParameter("@fchrVIPCusDefine6", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项6
                                            new SqlParameter("@fchrVIPCusDefine7", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项7
                                            new SqlParameter("@fchrVIPCusDefine8", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项8
                                            new SqlParameter("@fchrVIPCusDefine9", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项9
                                            new SqlParameter("@fchrVIPCusDefine10", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项10
                                            new SqlParameter("@fchrVIPCusDefine11", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项11
                                            new SqlParameter("@fchrVIPCusDefine12", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项12
                                            new SqlParameter("@fchrVIPCusDefine13", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项13
                                            new SqlParameter("@fchrVIPCusDefine14", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项14
                                            new SqlParameter("@fchrVIPCusDefine15", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项15
                                            new SqlParameter("@fchrVIPCusDefine16", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项16
                                            new SqlParameter("@fchrVIPCusDefine17", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项17
                                            new SqlParameter("@fchrVIPCusDefine18", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项18
                                            new SqlParameter("@fchrVIPCusDefine19", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项19
                                            new SqlParameter("@fchrVIPCusDefine20", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项20
                                            new SqlParameter("@fchrVIPCusDefine21", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项21
                                            new SqlParameter("@fchrVIPCusDefine22", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项22
                                            new SqlParameter("@fchrVIPCusDefine23", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项23
                                            new SqlParameter("@fchrVIPCusDefine24", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项24
                                            new SqlParameter("@fchrVIPCusDefine25", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项25
                                            new SqlParameter("@fchrVIPCusDefine26", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项26
                                            new SqlParameter("@fchrVIPCusDefine27", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项27
                                            new SqlParameter("@fchrVIPCusDefine28", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项28
                                            new SqlParameter("@fchrVIPCusDefine29", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项29
                                            new SqlParameter("@fchrVIPCusDefine30", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项30
                                            new SqlParameter("@fchrVIPCusDefine31", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项31
                                            new SqlParameter("@fchrVIPCusDefine32", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项32
                                            new SqlParameter("@fchrVIPCusDefine33", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项33
                                            new SqlParameter("@fchrVIPCusDefine34", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项34
                                            new SqlParameter("@fchrVIPCusDefine35", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项35
                                            new SqlParameter("@fchrVIPCusDefine36", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项36
                                            new SqlParameter("@fchrVIPCusDefine37", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项37
                                            new SqlParameter("@fchrVIPCusDefine38", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项38
                                            new SqlParameter("@fchrVIPCusDefine39", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项39
                                            new SqlParameter("@fchrVIPCusDefine40", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项40
                                            new SqlParameter("@fchrVIPCusDefine41", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项41
                                            new SqlParameter("@fchrVIPCusDefine42", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项42
                                            new SqlParameter("@fchrVIPCusDefine43", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项43
                                            new SqlParameter("@fchrVIPCusDefine44", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项44
                                            new SqlParameter("@fchrVIPCusDefine45", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项45
                                            new SqlParameter("@fchrVIPCusDefine46", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项46
                                            new SqlParameter("@fchrVIPCusDefine47", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项47
                                            new SqlParameter("@fchrVIPCusDefine48", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项48
                                            new SqlParameter("@fchrVIPCusDefine49", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项49
                                            new SqlParameter("@fchrVIPCusDefine50", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项50
                                            new SqlParameter("@fchrVIPCusDefine51", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项51
                                            new SqlParameter("@fchrVIPCusDefine52", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项52
                                            new SqlParameter("@fchrVIPCusDefine53", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项53
                                            new SqlParameter("@fchrVIPCusDefine54", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项54
                                            new SqlParameter("@fchrVIPCusDefine55", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项55
                                            new SqlParameter("@fchrVIPCusDefine56", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项56
                                            new SqlParameter("@fchrVIPCusDefine57", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项57
                                            new SqlParameter("@fchrVIPCusDefine58", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项58
                                            new SqlParameter("@fchrVIPCusDefine59", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项59
                                            new SqlParameter("@fchrVIPCusDefine60", SqlDbType.VarChar),//120,VARCHAR,Y,自定义项60
                                            new SqlParameter("@fdtmStop", SqlDbType.VarChar),//30,VARCHAR,Y,截至日期
                                            new SqlParameter("@fchrElectVipName", SqlDbType.VarChar),
                                            new SqlParameter("@fdtmElectCount", SqlDbType.VarChar),
                                            new SqlParameter("@fnarsex", SqlDbType.VarChar),
                                            new SqlParameter("@fintBirthdayYear", SqlDbType.VarChar),
                                            new SqlParameter("@fintBirthdayMonth", SqlDbType.VarChar),
                                            new SqlParameter("@fintBirthdayDay", SqlDbType.VarChar),
                                            new SqlParameter("@fnarcertificatetype", SqlDbType.VarChar),
                                            new SqlParameter("@fnarcertificatecode", SqlDbType.VarChar),
                                            new SqlParameter("@fnarphone", SqlDbType.VarChar),
                                            new SqlParameter("@fnarmobilephone", SqlDbType.VarChar),
                                            new SqlParameter("@fnaremail", SqlDbType.VarChar),
                                            new SqlParameter("@fnaraddress", SqlDbType.VarChar),
                                            new SqlParameter("@fnarpostalcode", SqlDbType.VarChar),
                                            new SqlParameter("@fchrTransactor", SqlDbType.VarChar),
                                            new SqlParameter("@fchrAccountID", SqlDbType.VarChar),
                                            };
            // The member ID is bound twice in this method: once for the lookup and again here as
            // the insert key. Both come from the same u8vipconsumerid string.
            sqlparam[0].Value = u8vipconsumerid;
            // Index 1 is the first NVarChar parameter.
            sqlparam[1].Value = fnarconsumername;
            sqlparam[2].Value = fnarconsumercode;
            sqlparam[3].Value = fchrVIPCardClassID;
            sqlparam[4].Value = fdtmApplyTime;
            sqlparam[5].Value = fchrDigStore;
            // Indexes 6 to 8 carry the three optional fields that default to "", so they are
            // always sent with a value.
            sqlparam[6].Value = fchrVIPCode;
            sqlparam[7].Value = fchrElectVipID;
            sqlparam[8].Value = fchrWXCode;
            // The custom fields occupy indexes 9 to 68 in order. Their values are null when the
            // element was absent.
            sqlparam[9].Value = fchrVIPCusDefine1;
            sqlparam[10].Value = fchrVIPCusDefine2;
            sqlparam[11].Value = fchrVIPCusDefine3;
            sqlparam[12].Value = fchrVIPCusDefine4;
            sqlparam[13].Value = fchrVIPCusDefine5;
            sqlparam[14].Value = fchrVIPCusDefine6;
            sqlparam[15].Value = fchrVIPCusDefine7;
            sqlparam[16].Value = fchrVIPCusDefine8;
            sqlparam[17].Value = fchrVIPCusDefine9;
            sqlparam[18].Value = fchrVIPCusDefine10;
            sqlparam[19].Value = fchrVIPCusDefine11;
            sqlparam[20].Value = fchrVIPCusDefine12;
            sqlparam[21].Value = fchrVIPCusDefine13;
            sqlparam[22].Value = fchrVIPCusDefine14;
            sqlparam[23].Value = fchrVIPCusDefine15;
            sqlparam[24].Value = fchrVIPCusDefine16;
            sqlparam[25].Value = fchrVIPCusDefine17;
            sqlparam[26].Value = fchrVIPCusDefine18;
            sqlparam[27].Value = fchrVIPCusDefine19;
            sqlparam[28].Value = fchrVIPCusDefine20;
            sqlparam[29].Value = fchrVIPCusDefine21;
            sqlparam[30].Value = fchrVIPCusDefine22;
            sqlparam[31].Value = fchrVIPCusDefine23;
            sqlparam[32].Value = fchrVIPCusDefine24;
            sqlparam[33].Value = fchrVIPCusDefine25;
            sqlparam[34].Value = fchrVIPCusDefine26;
            sqlparam[35].Value = fchrVIPCusDefine27;
            sqlparam[36].Value = fchrVIPCusDefine28;
            sqlparam[37].Value = fchrVIPCusDefine29;
            sqlparam[38].Value = fchrVIPCusDefine30;
            sqlparam[39].Value = fchrVIPCusDefine31;
            sqlparam[40].Value = fchrVIPCusDefine32;
            sqlparam[41].Value = fchrVIPCusDefine33;
            sqlparam[42].Value = fchrVIPCusDefine34;
            sqlparam[43].Value = fchrVIPCusDefine35;
            sqlparam[44].Value = fchrVIPCusDefine36;
            sqlparam[45].Value = fchrVIPCusDefine37;
            sqlparam[46].Value = fchrVIPCusDefine38;
            sqlparam[47].Value = fchrVIPCusDefine39;
            sqlparam[48].Value = fchrVIPCusDefine40;
            sqlparam[49].Value = fchrVIPCusDefine41;
            sqlparam[50].Value = fchrVIPCusDefine42;
            sqlparam[51].Value = fchrVIPCusDefine43;
            sqlparam[52].Value = fchrVIPCusDefine44;
            sqlparam[53].Value = fchrVIPCusDefine45;
            sqlparam[54].Value = fchrVIPCusDefine46;
            sqlparam[55].Value = fchrVIPCusDefine47;
            sqlparam[56].Value = fchrVIPCusDefine48;
            sqlparam[57].Value = fchrVIPCusDefine49;
            sqlparam[58].Value = fchrVIPCusDefine50;
            sqlparam[59].Value = fchrVIPCusDefine51;
            sqlparam[60].Value = fchrVIPCusDefine52;
            sqlparam[61].Value = fchrVIPCusDefine53;
            sqlparam[62].Value = fchrVIPCusDefine54;
            sqlparam[63].Value = fchrVIPCusDefine55;
            sqlparam[64].Value = fchrVIPCusDefine56;
            sqlparam[65].Value = fchrVIPCusDefine57;
            sqlparam[66].Value = fchrVIPCusDefine58;
            sqlparam[67].Value = fchrVIPCusDefine59;
            sqlparam[68].Value = fchrVIPCusDefine60;
            // The local fdtmEnd is bound to the parameter named @fdtmStop. This mapping exists
            // only here.
            sqlparam[69].Value = fdtmEnd;
            sqlparam[70].Value = fchrElectVipName;
            sqlparam[71].Value = fdtmElectCount;
            // Indexes 72 to 83 follow the order of the optional reads above. Any of them may be
            // null if the element was missing.
            sqlparam[72].Value = fnarsex;
            sqlparam[73].Value = fintBirthdayYear;
            sqlparam[74].Value = fintBirthdayMonth;
            sqlparam[75].Value = fintBirthdayDay;
            sqlparam[76].Value = fnarcertificatetype;
            sqlparam[77].Value = fnarcertificatecode;
            sqlparam[78].Value = fnarphone;
            sqlparam[79].Value = fnarmobilephone;
            sqlparam[80].Value = fnaremail;
            sqlparam[81].Value = fnaraddress;
            sqlparam[82].Value = fnarpostalcode;
            sqlparam[83].Value = fchrTransactor;
            // The account ID is last, at index 84. It matches the final entry in the parameter
            // array.
            sqlparam[84].Value = fchrAccountID;
            // The insert procedure runs for every request that passes validation, whether or not
            // the lookup found the member. If it throws, the catch returns an Error envelope and
            // U8SaveVipconsumer is never called.
            DatabaseUtility.RunProc("dt_RM_InsertVIPConsumer_Store", sqlparam);




            // Three cases count as "not found": no DataSet, a DataSet with no tables, or a first
            // table with zero rows. Only then is U8SaveVipconsumer called. Any row in the first
            // table sends control to the trace-only branch.
            if (vipResultDs == null || vipResultDs.Tables.Count == 0 || vipResultDs.Tables[0].Rows.Count == 0)             ///不存在时才进行下一步同步
            {
                // An empty string means success. U8SaveVipconsumer signals failure by writing a
                // message into this variable through the ref parameter.
                string syncVipMsg = "";
                // The return value becomes fintwechatid in the success reply. It is assigned
                // before syncVipMsg is checked, but it is only used if syncVipMsg stays empty.
                fintwechatid = U8SaveVipconsumer(UEConnectType,fchrAccountID, u8vipconsumerid, fchrDigStore, ref syncVipMsg);
                // Any non-empty text counts as failure. By this point the insert procedure has
                // already run, and nothing shown here undoes it when this branch returns an error.
                if (syncVipMsg != "")
                {
                    // The failure text from U8SaveVipconsumer is encoded in the same Base64 UTF-8
                    // way as the validation messages.
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(syncVipMsg)) + "</Error></WebSeriveResult>";
                }
            }
            else
            {
                // On this path only a trace line is written and fintwechatid stays "". The caller
                // therefore gets a success reply with an empty fintwechatid attribute.
                UFIDA.Retail.Utility.Tracer.WriteLine("管理端已存在该会员不需要同步线上！");
            }

        }
        catch (Exception ex) { UFIDA.Retail.Utility.Logger.WriteLine(ex.Message); return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>"; }


        // The value is placed between single quotes as given. For example, a return of "1024"
        // gives <Data fintwechatid='1024' />, and the existing-member path gives <Data
        // fintwechatid='' />.
        string returnXml = "<Data fintwechatid='" + fintwechatid + "' />";
        // Only the success reply is traced here. Error replies from the catch go to Logger
        // instead.
        UFIDA.Retail.Utility.Tracer.WriteLine(returnXml);
        // Reached only when no return inside the try was taken and no exception was caught.
        return returnXml;
    }


}
