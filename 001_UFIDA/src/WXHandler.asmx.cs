/*
 * Receives an encrypted query string, decrypts it once, and routes the request by its fintType
 * field to one of several private handlers. Each handler reads its inputs from the MyFilter
 * elements of the decrypted XML, fills a SqlParameter array, runs one stored procedure through
 * DatabaseUtility.RunProc and reads back a single string output parameter. Most handlers return
 * that output as UTF-8 bytes in Base64 inside a WebSeriveResult element, but the system-parameter
 * read returns it unwrapped. Failures are logged and returned as a Base64 message inside an Error
 * element. That happens either in a handler's own catch or, for checks thrown before a handler's
 * try block, in the dispatcher's catch.
 */
using System;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using UFIDA.Retail.Utility;

/// <summary>
/// WXHandler 的摘要说明
/// </summary>
[WebService(Namespace = "http://tempuri.org/")]
[WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
[System.ComponentModel.ToolboxItem(false)]
public class WXHandler : WebServiceHandlerBase
{
    private U8RM_LanguageLib.GetMessage getms = new U8RM_LanguageLib.GetMessage();
    /// <summary>
    /// Holds the Language field of the current request. GetResult overwrites it on every call and
    /// falls back to zh-CN, so it only reflects the most recent request on this instance.
    /// </summary>
    private string languageType = "zh-CN";


    public WXHandler()
    {
    }	

    /// <summary>
    /// Decrypts the payload once and passes the decrypted XML to every handler, so handlers read
    /// plain fields and never decrypt again. Decryption and the first two field reads run before
    /// the try, so a payload that fails to decrypt or parse is not turned into an Error element by
    /// this method.
    /// </summary>
    public override string GetResult(string queryXml)
    {
        string result = "";

        string queryDecryptXml = UFIDA.Retail.Utility.DESCryptoServiceHelper.Decrypt(queryXml);
        // fintType is compared as an exact string, so a value such as "01" or " 1" matches no
        // branch and falls through to the empty reply at the end.
        string strFintType = GetQueryFieldValue(queryDecryptXml, "fintType");
        languageType = GetQueryFieldValue(queryDecryptXml, "Language");        //获取Web端的语言类型

        // Covers both an absent field, for which GetQueryFieldValue returns null, and a field
        // whose Value attribute is empty.
        if (string.IsNullOrEmpty(languageType))
        {
            languageType = "zh-CN";
        }

        try
        {
            if (strFintType == "1")
            {
                result = this.BindVip(queryDecryptXml);
                return result;
            }
            else if (strFintType == "2")
            {
                result = this.UnBindVip(queryDecryptXml);
                return result;
            }
            else if (strFintType == "3")
            {
                result = this.BindStoredCard(queryDecryptXml);
                return result;
            }
            else if (strFintType == "4")
            {
                result = this.UnBindStoredCard(queryDecryptXml);
                return result;
            }
            else if (strFintType == "5")
            {
                // Types 5 and 13 both route to GetVipPointAlertInfo, so they produce the same
                // reply for the same input.
                result = this.GetVipPointAlertInfo(queryDecryptXml);
                return result;
            }
            else if (strFintType == "6")
            {
                result = this.GetVipConsumeDetail(queryDecryptXml);
                return result;
            }
            else if (strFintType == "7")
            {
                result = this.GetStoredCardInfo(queryDecryptXml);
                return result;
            }
            else if (strFintType == "8")
            {
                result = this.GetStoredCardDetail(queryDecryptXml);
                return result;
            }
            else if (strFintType == "9")
            {
                result = this.GetArountStores(queryDecryptXml);
                return result;
            }
            else if (strFintType == "10")
            {
                // Types 10 and 11 both route to SetSubscribe, which reads fintType again itself.
                // It sends OperatorType 0 for 10 and 1 for 11.
                result = this.SetSubscribe(queryDecryptXml);
                return result;
            }
            else if (strFintType == "11")
            {
                result = this.SetSubscribe(queryDecryptXml);
                return result;
            }
            else if (strFintType == "12")
            {
                result = this.GetAccountInfo(queryDecryptXml);
                return result;
            }
            else if (strFintType == "13")
            {
                result = this.GetVipPointAlertInfo(queryDecryptXml);
                return result;
            }
            else if (strFintType == "14")
            {
                result = this.GetElecGift(queryDecryptXml);
                return result;
            }
            else if (strFintType == "99")
            {
                // Type 99 is the only branch whose successful result is the raw procedure output,
                // with no Base64 or WebSeriveResult wrapping.
                result = this.GetUserPara(queryDecryptXml);
                return result;
            }
            // Any fintType not listed above, including a missing one (null), returns an empty
            // string rather than an Error element.
            return "";
        }
        catch (Exception ex)
        {
            // Mainly catches the checks that handlers throw before entering their own try blocks,
            // such as an empty fchrWXID or unparsable coordinates. The message is Base64-encoded
            // from UTF-8 so that Chinese text or XML-special characters cannot break the envelope.
            // For example, the message abc becomes YWJj.
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    #region 微信相关接口
    /// <summary>
    /// 绑定会员
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string BindVip(string queryDecryptXml)
    {
        // Calls s_U8RM_BindWXID with OperatorType 0. BindStoredCard calls the same procedure with
        // OperatorType 1, so the parameter names and order must stay identical in both methods.
        string fchrWXID = this.GetQueryFieldValue(queryDecryptXml, "fchrWXID");
        // This throw sits outside the try, so the message reaches the caller through GetResult's
        // catch, not through this method's own catch.
        if (string.IsNullOrEmpty(fchrWXID))
        {
            throw new Exception("传入的微信ID不能为空值！");
        }
        // Card number, mobile and account are not checked, and a missing field reaches the
        // procedure as whatever GetQueryFieldValue returned, including null.
        string fchrVIPCardNo = this.GetQueryFieldValue(queryDecryptXml, "fchrVIPCardNo");
        string fchrMobile = this.GetQueryFieldValue(queryDecryptXml, "fchrMobile");
        string fchrWXAccount = this.GetQueryFieldValue(queryDecryptXml, "fchrWXAccount");

        try
        {
            // Only @Result declares a size here, 100 characters, which is the room the procedure
            // has for its reply text.
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@WXID",SqlDbType.NVarChar),
                    new SqlParameter("@CardNo",SqlDbType.NVarChar),
                    new SqlParameter("@Mobile",SqlDbType.NVarChar),
                    new SqlParameter("@PassWord",SqlDbType.NVarChar),
                    new SqlParameter("@WXAccount",SqlDbType.NVarChar),
                    new SqlParameter("@OperatorType",SqlDbType.Int),
                    new SqlParameter("@Result",SqlDbType.NVarChar,100)
                };
            param[0].Value = fchrWXID;
            param[1].Value = fchrVIPCardNo;
            param[2].Value = fchrMobile;
            // Member binding identifies the card by number and mobile, so the password slot is
            // sent as DBNull. BindStoredCard does the reverse: it sends DBNull for mobile and an
            // encrypted password.
            param[3].Value = DBNull.Value;
            param[4].Value = fchrWXAccount;
            param[5].Value = 0;
            // Only the direction is set. The procedure supplies the value, which can be read only
            // after RunProc returns.
            param[6].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_BindWXID", param);

            // If the procedure leaves @Result as DBNull, ToString gives an empty string and the
            // reply is an empty WebSeriveResult element. A reply text of OK would be sent as T0s=.
            return "<WebSeriveResult>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(param[6].Value.ToString())) + "</WebSeriveResult>";

        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 解绑会员
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string UnBindVip(string queryDecryptXml)
    {
        // Shares s_U8RM_UnBindWXID with UnBindStoredCard. Both send only the identifier and differ
        // solely by OperatorType: 0 here and 1 there.
        string fchrWXID = this.GetQueryFieldValue(queryDecryptXml, "fchrWXID");
        if (string.IsNullOrEmpty(fchrWXID))
        {
            throw new Exception("传入的微信ID不能为空值！");
        }
        try
        {
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@WXID",SqlDbType.NVarChar),
                    new SqlParameter("@OperatorType",SqlDbType.Int),
                    new SqlParameter("@Result",SqlDbType.NVarChar,100)
                };
            param[0].Value = fchrWXID;
            // OperatorType 0 selects the member variant of the shared unbind procedure.
            param[1].Value = 0;
            param[2].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_UnBindWXID", param);

            return "<WebSeriveResult>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(param[2].Value.ToString())) + "</WebSeriveResult>";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 绑定储值卡
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string BindStoredCard(string queryDecryptXml)
    {
        // The account is read before the identifier check but is optional. Only fchrWXID and the
        // card code are required, and both checks throw outside the try.
        string fchrWXID = this.GetQueryFieldValue(queryDecryptXml, "fchrWXID");
        string fchrWXAccount = this.GetQueryFieldValue(queryDecryptXml, "fchrWXAccount");
        if (string.IsNullOrEmpty(fchrWXID))
        {
            throw new Exception("传入的微信ID不能为空值！");
        }

        string fchrCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCardCode");
        if (string.IsNullOrEmpty(fchrCode))
        {
            throw new Exception("传入的储值卡卡号不能为空值！");
        }

        // The password is not required. Whatever is read, including null, is passed through
        // EncryptCardPassword, so only the encrypted form reaches the procedure.
        string fchrPassWord = this.GetQueryFieldValue(queryDecryptXml, "fchrPassWord");

        try
        {
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@WXID",SqlDbType.NVarChar),
                    new SqlParameter("@CardNo",SqlDbType.NVarChar),
                    new SqlParameter("@Mobile",SqlDbType.NVarChar),
                    new SqlParameter("@PassWord",SqlDbType.NVarChar),
                    new SqlParameter("@WXAccount",SqlDbType.NVarChar),
                    new SqlParameter("@OperatorType",SqlDbType.Int),
                    new SqlParameter("@Result",SqlDbType.NVarChar,100)
                };
            param[0].Value = fchrWXID;
            param[1].Value = fchrCode;
            // Mobile is sent as DBNull for stored cards. The card code occupies the same @CardNo
            // slot that BindVip uses for the member card number.
            param[2].Value = DBNull.Value;
            param[3].Value = DESCryptoServiceHelper.EncryptCardPassword(fchrPassWord);
            param[4].Value = fchrWXAccount;
            // OperatorType 1 selects the stored-card variant in the procedure that BindVip also
            // uses.
            param[5].Value = 1;
            param[6].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_BindWXID", param);

            return "<WebSeriveResult>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(param[6].Value.ToString())) + "</WebSeriveResult>";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 解绑储值卡
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string UnBindStoredCard(string queryDecryptXml)
    {
        string fchrWXID = this.GetQueryFieldValue(queryDecryptXml, "fchrWXID");
        if (string.IsNullOrEmpty(fchrWXID))
        {
            throw new Exception("传入的微信ID不能为空值！");
        }
        try
        {
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@WXID",SqlDbType.NVarChar),
                    new SqlParameter("@OperatorType",SqlDbType.Int),
                    new SqlParameter("@Result",SqlDbType.NVarChar,100)
                };
            param[0].Value = fchrWXID;
            // OperatorType 1 selects the stored-card variant, matching the value BindStoredCard
            // sends.
            param[1].Value = 1;
            param[2].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_UnBindWXID", param);

            return "<WebSeriveResult>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(param[2].Value.ToString())) + "</WebSeriveResult>";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 获取会员积分信息
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string GetVipPointInfo(string queryDecryptXml)
    {
        // Sends only the identifier to s_U8RM_GetVipPointInfoForWX and wraps the 100-character
        // output in the usual Base64 envelope.
        string fchrWXID = this.GetQueryFieldValue(queryDecryptXml, "fchrWXID");
        if (string.IsNullOrEmpty(fchrWXID))
        {
            throw new Exception("传入的微信ID不能为空值！");
        }
        try
        {
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@WXID",SqlDbType.NVarChar),
                    new SqlParameter("@Result",SqlDbType.NVarChar,100)
                };
            param[0].Value = fchrWXID;
            param[1].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_GetVipPointInfoForWX", param);

            return "<WebSeriveResult>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(param[1].Value.ToString())) + "</WebSeriveResult>";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 获取会员消费详细
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string GetVipConsumeDetail(string queryDecryptXml)
    {
        string fchrWXID = this.GetQueryFieldValue(queryDecryptXml, "fchrWXID");
        // The page index is not checked. Convert.ToInt32 turns a missing (null) value into 0,
        // while non-numeric text throws a FormatException inside the try, which this method's
        // catch returns as an Error element.
        string fintPageIndex = this.GetQueryFieldValue(queryDecryptXml, "fintPageIndex");
        if (string.IsNullOrEmpty(fchrWXID))
        {
            throw new Exception("传入的微信ID不能为空值！");
        }
        try
        {
            // The output is sized at 1000 characters, ten times the buffer used by the bind and
            // unbind calls.
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@WXID",SqlDbType.NVarChar),
                    new SqlParameter("@PageIndex",SqlDbType.Int),
                    new SqlParameter("@Result",SqlDbType.NVarChar,1000)
                };
            param[0].Value = fchrWXID;
            param[1].Value = Convert.ToInt32(fintPageIndex);
            param[2].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_GetVipConsumeForWX", param);

            return "<WebSeriveResult>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(param[2].Value.ToString())) + "</WebSeriveResult>";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 获取储值卡信息
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string GetStoredCardInfo(string queryDecryptXml)
    {
        // Sends only the identifier to s_U8RM_GetStoredCardInfoForWX and returns its output in the
        // usual Base64 envelope.
        string fchrWXID = this.GetQueryFieldValue(queryDecryptXml, "fchrWXID");
        if (string.IsNullOrEmpty(fchrWXID))
        {
            throw new Exception("传入的微信ID不能为空值！");
        }
        try
        {
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@WXID",SqlDbType.NVarChar),
                    new SqlParameter("@Result",SqlDbType.NVarChar,100)
                };
            param[0].Value = fchrWXID;
            param[1].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_GetStoredCardInfoForWX", param);

            return "<WebSeriveResult>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(param[1].Value.ToString())) + "</WebSeriveResult>";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 获取储值卡消费详细
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string GetStoredCardDetail(string queryDecryptXml)
    {
        // Follows the same paging rules as GetVipConsumeDetail: a missing fintPageIndex becomes
        // page 0, and non-numeric text is reported through this method's catch.
        string fchrWXID = this.GetQueryFieldValue(queryDecryptXml, "fchrWXID");
        string fintPageIndex = this.GetQueryFieldValue(queryDecryptXml, "fintPageIndex");
        if (string.IsNullOrEmpty(fchrWXID))
        {
            throw new Exception("传入的微信ID不能为空值！");
        }
        try
        {
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@WXID",SqlDbType.NVarChar),
                    new SqlParameter("@PageIndex",SqlDbType.Int),
                    new SqlParameter("@Result",SqlDbType.NVarChar,1000)
                };
            param[0].Value = fchrWXID;
            param[1].Value = Convert.ToInt32(fintPageIndex);
            param[2].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_GetStoredCardDetailForWX", param);

            return "<WebSeriveResult>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(param[2].Value.ToString())) + "</WebSeriveResult>";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 根据当前坐标获取周边门店列表
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string GetArountStores(string queryDecryptXml)
    {
        // The identifier is read but, unlike in the other handlers, not required. Only latitude
        // and longitude must be present, and fchrWXID is passed on even when null.
        string fchrWXID = this.GetQueryFieldValue(queryDecryptXml, "fchrWXID");
        string flotLatitude = this.GetQueryFieldValue(queryDecryptXml, "flotLatitude");
        string flotLongitude = this.GetQueryFieldValue(queryDecryptXml, "flotLongitude");
        if (string.IsNullOrEmpty(flotLatitude))
        {
            throw new Exception("传入纬度参数不能为空！");
        }
        if (string.IsNullOrEmpty(flotLongitude))
        {
            throw new Exception("传入经度参数不能为空！");
        }
        // Both coordinates are parsed before the try, so text such as "north" raises a
        // FormatException that reaches GetResult's catch. Convert.ToDecimal parses with the
        // current culture, so the decimal separator must match the server's culture settings.
        decimal decLatitude = Convert.ToDecimal(flotLatitude);
        decimal decLongitude = Convert.ToDecimal(flotLongitude);
        try
        {
            // @Result is sized at 4000 characters, the largest buffer in this class, because the
            // whole reply comes back as one string.
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@WXID",SqlDbType.NVarChar),
                    new SqlParameter("@Latitude",SqlDbType.Decimal),
                    new SqlParameter("@Longitude",SqlDbType.Decimal),
                    new SqlParameter("@Result",SqlDbType.NVarChar,4000)
                };
            param[0].Value = fchrWXID;
            param[1].Value = decLatitude;
            param[2].Value = decLongitude;
            param[3].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_GetArountStoresForWX", param);

            return "<WebSeriveResult>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(param[3].Value.ToString())) + "</WebSeriveResult>";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 设置会员关注信息
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string SetSubscribe(string queryDecryptXml)
    {
        // Reads fintType from the XML itself rather than taking it as an argument. Any value other
        // than "10" sends OperatorType 1, so route 11 and any other caller both get 1.
        string fchrWXID = this.GetQueryFieldValue(queryDecryptXml, "fchrWXID");
        if (string.IsNullOrEmpty(fchrWXID))
        {
            throw new Exception("传入的微信ID不能为空值！");
        }
        string strFintType = this.GetQueryFieldValue(queryDecryptXml, "fintType");
        try
        {
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@WXID",SqlDbType.NVarChar),
                    new SqlParameter("@OperatorType",SqlDbType.Int),
                    new SqlParameter("@Result",SqlDbType.NVarChar,100)
                };
            param[0].Value = fchrWXID;
            if (strFintType == "10")
            {
                param[1].Value = 0;
            }
            else
            {
                param[1].Value = 1;
            }
            param[2].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_SetWXSubscribe", param);

            return "<WebSeriveResult>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(param[2].Value.ToString())) + "</WebSeriveResult>";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 获取会员及储值卡合并信息
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string GetAccountInfo(string queryDecryptXml)
    {
        // Sends only the identifier to s_U8RM_GetAccountInfoForWX and returns the 1000-character
        // output in the usual Base64 envelope.
        string fchrWXID = this.GetQueryFieldValue(queryDecryptXml, "fchrWXID");
        if (string.IsNullOrEmpty(fchrWXID))
        {
            throw new Exception("传入的微信ID不能为空值！");
        }
        try
        {
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@WXID",SqlDbType.NVarChar),
                    new SqlParameter("@Result",SqlDbType.NVarChar,1000)
                };
            param[0].Value = fchrWXID;
            param[1].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_GetAccountInfoForWX", param);

            return "<WebSeriveResult>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(param[1].Value.ToString())) + "</WebSeriveResult>";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 获取会员积分提醒信息
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string GetVipPointAlertInfo(string queryDecryptXml)
    {
        // Serves both fintType 5 and 13. Paging follows GetVipConsumeDetail, with a missing page
        // index becoming 0, and the output is sized at 2000 characters.
        string fchrWXID = this.GetQueryFieldValue(queryDecryptXml, "fchrWXID");
        string fintPageIndex = this.GetQueryFieldValue(queryDecryptXml, "fintPageIndex");
        if (string.IsNullOrEmpty(fchrWXID))
        {
            throw new Exception("传入的微信ID不能为空值！");
        }
        try
        {
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@WXID",SqlDbType.NVarChar),
                    new SqlParameter("@PageIndex",SqlDbType.Int),
                    new SqlParameter("@Result",SqlDbType.NVarChar,2000)
                };
            param[0].Value = fchrWXID;
            param[1].Value = Convert.ToInt32(fintPageIndex);
            param[2].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_GetVipPointInfoAlertForWX", param);

            return "<WebSeriveResult>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(param[2].Value.ToString())) + "</WebSeriveResult>";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 获取会员电子赠券信息
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string GetElecGift(string queryDecryptXml)
    {
        // Sends only the identifier to s_U8RM_GetElecGiftForWX and returns the 1000-character
        // output in the usual Base64 envelope.
        string fchrWXID = this.GetQueryFieldValue(queryDecryptXml, "fchrWXID");
        if (string.IsNullOrEmpty(fchrWXID))
        {
            throw new Exception("传入的微信ID不能为空值！");
        }
        try
        {
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@WXID",SqlDbType.NVarChar),
                    new SqlParameter("@Result",SqlDbType.NVarChar,1000)
                };
            param[0].Value = fchrWXID;
            param[1].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_GetElecGiftForWX", param);

            return "<WebSeriveResult>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(param[1].Value.ToString())) + "</WebSeriveResult>";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }
    #endregion

    #region 系统参数读取
    /// <summary>
    /// 读取系统参数
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    private string GetUserPara(string queryDecryptXml)
    {
        // fchrParaCode is not checked, so a missing code reaches s_U8RM_GetSysPara as null.
        string strParaCode = this.GetQueryFieldValue(queryDecryptXml, "fchrParaCode");
        try
        {
            SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@ParaCode",SqlDbType.NVarChar),
                    new SqlParameter("@Result",SqlDbType.NVarChar,200)
                };
            param[0].Value = strParaCode;
            param[1].Direction = ParameterDirection.Output;
            DatabaseUtility.RunProc("s_U8RM_GetSysPara", param);

            // On success the value is returned as plain text, while failures still use the Base64
            // Error envelope. A caller must therefore tell the two apart by their content.
            return param[1].Value.ToString();
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }
    #endregion

    /// <summary>
    /// Finds every element named MyFilter anywhere in the document, in document order, and returns
    /// the Value attribute of the first one whose Field attribute equals filedName exactly, with
    /// case counting. Later duplicates are ignored, and null is returned when nothing matches. The
    /// XML is parsed again on every call, so a handler that reads four fields parses the document
    /// four times.
    /// </summary>
    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        XmlDocument doc = new XmlDocument();
        // LoadXml throws an XmlException on malformed input. Because GetResult calls this method
        // before its try, such a failure propagates to the service caller.
        doc.LoadXml(queryXml);
        XmlNodeList myFilterElements = doc.GetElementsByTagName("MyFilter");
        foreach (XmlNode node in myFilterElements)
        {
            // Each MyFilter element needs a Field attribute, and a matching one needs a Value
            // attribute. A missing attribute makes the indexer return null, and the .Value access
            // then throws.
            if (node.Attributes["Field"].Value == filedName)
            {
                string value = node.Attributes["Value"].Value;
                return value;
            }
        }
        return null;
    }
}
