/*
 * Decrypts an incoming query, reads its fintType and Language fields, and routes the request to a
 * member-points or member-archive handler chosen by fintType. Any exception from a handler becomes
 * an Error element whose text is the Base64 of the message's UTF-8 bytes. The dsStoredCard field
 * is shared by the handlers as scratch space for their latest query result. The two handlers shown
 * count a member's point-earning records in a date window, and check whether a mobile number is
 * already used by another member. The mobile check looks locally first and, for a new member, can
 * pull archives from a remote source and then repeat the same local query.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using Microsoft.Win32;

using UFIDA.Retail.BackendSystem;
using UFIDA.Retail.Utility;


/// <summary>
/// summary:积分接口
/// </summary>
public partial class VIPPointHandler : WebServiceHandlerBase
{
    /// <summary>
    /// Holds whatever DataSet the most recent handler query produced; every handler overwrites it,
    /// so it is only meaningful right after the ExecuteDataSet call that filled it.
    /// </summary>
    DataSet dsStoredCard;
    StoredCardHandlerUE scUE = new StoredCardHandlerUE();
    U8RM_LanguageLib.GetMessage getms = new U8RM_LanguageLib.GetMessage();
    /// <summary>
    /// Reset on every GetResult call from the request's Language field, so a value never carries
    /// over between requests.
    /// </summary>
    string languageType = "zh-CN";

    public VIPPointHandler()
    {
    }
    public override string GetResult(string queryXml)
    {

        string fintType;//查询类型
        string strReturn = "";

        // Field lookups below all read this decrypted text, never the raw queryXml.
        string queryDecryptXml = DESCryptoServiceHelper.Decrypt(queryXml);

        fintType = GetQueryFieldValue(queryDecryptXml, "fintType");
        languageType = GetQueryFieldValue(queryDecryptXml, "Language");
        // A missing or empty Language falls back to zh-CN, so languageType is never empty past
        // this point.
        if (string.IsNullOrEmpty(languageType))
        {
            languageType = "zh-CN";
        }
        try
        {

            // Runs before dispatch for every fintType, including those whose handler ignores it
            // (4, 6, 8, 9, 13); if it throws, the catch below returns an Error result and no
            // handler runs.
            string UEConnectType = scUE.CheckOpenTaldaVel();

            if (fintType == "0")
            {
                Tracer.WriteLine("获取积分的精确查询：" + queryDecryptXml);
                strReturn = GetVipPointInfo(UEConnectType, queryDecryptXml);
                return strReturn;
            }
            else if (fintType == "1")  //更新让积分记录关联到单据上
            {

                Tracer.WriteLine("更新会员积分：" + queryDecryptXml);
                strReturn = UpdateVipPointInfo(UEConnectType, queryDecryptXml);
                Tracer.WriteLine("更新会员积分返回：" + strReturn);
                return strReturn;
            }
            else if (fintType == "2")  //交易完成前的重算积分,兑付积分
            {

                Tracer.WriteLine("积分兑付" + queryDecryptXml);
                strReturn = UpdateVipPointInfo2(UEConnectType, queryDecryptXml);
                Tracer.WriteLine("积分兑付积分返回：" + strReturn);
                return strReturn;
            }
            else if (fintType == "3")  //积分抵款
            {

                Tracer.WriteLine("积分抵款" + queryDecryptXml);
                strReturn = UpdateVipPointInfo3(UEConnectType, queryDecryptXml);
                Tracer.WriteLine("积分抵款返回：" + strReturn);
                return strReturn;
            }
            else if (fintType == "4")//更新让积分记录关联到单据上   --零售小票积分更新
            {
                strReturn = UpdateVipPointInfo4(queryDecryptXml);
                return strReturn;
            }
            else if (fintType == "5")//查询会员档案
            {
                Tracer.WriteLine("查询会员档案字符串：" + queryDecryptXml);
                strReturn = GetVipArch(UEConnectType, queryDecryptXml);
                Tracer.WriteLine("查询会员档案返回串：" + strReturn);
                return strReturn;
            }
            else if (fintType == "6")//获取消费记录
            {
                strReturn = GetVipConsumeDetail(queryDecryptXml);
                return strReturn;
            }
            else if (fintType == "7")//保存会员档案
            {
                Tracer.WriteLine("保存会员档案字符串：" + queryDecryptXml);
                strReturn = SaveVipCsmInfo(UEConnectType, queryDecryptXml);
                return strReturn;
            }
            else if (fintType == "8")//获取会员积分（查询）
            {
                strReturn = GetValidPointForQuery(queryDecryptXml);
                return strReturn;
            }
            else if (fintType == "9")//获取会员积分（销售）
            {
                strReturn = GetValidPointForSale(queryDecryptXml);
                return strReturn;
            }
            else if (fintType == "10")//手机号码是否重复
            {
                Tracer.WriteLine("手机号唯一性判断：" + queryDecryptXml);
                strReturn = CheckVipMobileOnly(UEConnectType, queryDecryptXml);
                return strReturn;
            }
            else if (fintType == "11")//调UE连接口
            {
                Tracer.WriteLine("调UE联接口字符串：" + queryDecryptXml);
                strReturn = PostUEServer(UEConnectType, queryDecryptXml);
                Tracer.WriteLine("调UE联接口返回串：" + strReturn);
                return strReturn;
            }
            else if (fintType == "12")//调手机号 UE短信验证接口
            {
                Tracer.WriteLine("调短信验证接口字符串：" + queryDecryptXml);
                strReturn = PostUEMobileMessage(UEConnectType, queryDecryptXml);
                return strReturn;
            }
            else if (fintType == "13")//获取某个时间段算了几笔积分
            {
                Tracer.WriteLine("某个时间段算了几笔积分 ：" + queryDecryptXml);
                strReturn = CheckVipCalPointTime(queryDecryptXml);
                return strReturn;
            }

            else if (fintType == "15")
            {
                Tracer.WriteLine("易联会员ID在线获取此会员的最新积分 ：" + queryDecryptXml);
                strReturn = GetVipArchTaldaVel(UEConnectType, queryDecryptXml);
                return strReturn;
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            // Base64 keeps characters such as < or & in the message from breaking the XML wrapper;
            // for example the message "ab" becomes YWI=.
            strReturn= "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return strReturn;
        }
        // Reached when fintType matches no branch, such as "14" or a missing field, giving an
        // empty string rather than an Error.
        return "";
    }

    #region 检查某一会员在时间段内的积分

    /// <summary>
    /// Counts the member's records with positive fintPoint, optionally bounded by fdtmBegin and
    /// fdtmEnd, and returns the encoded DataSet holding one calCount row; an empty member ID yields
    /// an empty string.
    /// </summary>
    string CheckVipCalPointTime(string queryDecryptXml)
    {
        string vipConsumerID = GetQueryFieldValue(queryDecryptXml, "fchrVIPConsumerID");
        string fdtmBegin = GetQueryFieldValue(queryDecryptXml, "fdtmBegin");
        string fdtmEnd = GetQueryFieldValue(queryDecryptXml, "fdtmEnd");
        string strSQL = "";
        string returnStr = "";
        try
        {
            if (vipConsumerID != "")
            {
                // Only rows with fintPoint greater than zero are counted. Single quotes in each
                // value are doubled so the value stays inside its SQL string literal.
                strSQL = " select COUNT(0) as calCount from dbo.VIPPointRecord with(nolock) where fintPoint>0 and fchrVIPConsumerID='" + vipConsumerID.Replace("'", "''") + "' ";
                if (!string.IsNullOrEmpty(fdtmBegin))
                {
                    // The begin bound is inclusive and the end bound at 169 is exclusive. Two
                    // windows that share a boundary therefore never both count the same record.
                    strSQL += " and fdtmDate>='" + fdtmBegin.Replace("'", "''") + "'";
                }
                if (!string.IsNullOrEmpty(fdtmEnd))
                {
                    strSQL += " and fdtmDate<'" + fdtmEnd.Replace("'", "''") + "' ";
                }
                dsStoredCard = DatabaseUtility.ExecuteDataSet(strSQL);
                if (dsStoredCard != null)
                {
                    // COUNT always produces one row, so any successful query is encoded and
                    // returned here.
                    if (dsStoredCard.Tables[0].Rows.Count > 0 || !string.IsNullOrEmpty(vipConsumerID))
                    {
                        returnStr = NetworkUtility.EncodeDataSet(dsStoredCard);
                        return returnStr;
                    }
                }
            }
              
           
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            returnStr = "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return returnStr;
        }
        // Reached only when the member ID was empty, so the traced and returned value is the empty
        // string.
        Tracer.WriteLine(returnStr);
        return returnStr;
    }

    #endregion

    #region 判断手机号唯一性--系统内 和可以 连 u8 云的基础档案同时判断不同

    /// <summary>
    /// Returns the other members who already hold this mobile number as an encoded DataSet. Passing
    /// VipConsumerID excludes that member, which covers editing an existing member. A store ID
    /// limits the search to the store's brand. An empty mobile number returns an empty string.
    /// </summary>
    string CheckVipMobileOnly(string UEConnectType, string queryDecryptXml)
    {

        string mobilephone = GetQueryFieldValue(queryDecryptXml, "Cmobilephone");
        string vipConsumerID = GetQueryFieldValue(queryDecryptXml, "VipConsumerID");
        GetQueryFieldValue(queryDecryptXml, "AccountID");
        string fchrStoreDefineID = GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");

        string returnStr = "";
        string strSQL = "";
        //--判断系统内是否有
        try
        {
            if (mobilephone != "")
            {
                strSQL = " select fchrvipconsumerid ,fnarmobilephone  from vipConsumer WITH(NOLOCK) where fnarmobilephone='" + mobilephone.Replace("'", "''") + "'  ";
                if (!string.IsNullOrEmpty(vipConsumerID))
                {
                    // Excluding the caller's own ID stops an existing member from matching their
                    // own stored number.
                    strSQL += " and fchrvipconsumerid<>'" + vipConsumerID.Replace("'", "''") + "'";
                }
                if (!string.IsNullOrEmpty(fchrStoreDefineID))
                {
                    // Uniqueness is checked only among members of the same brand as the given
                    // store.
                    strSQL += " and fchrBrandID in (SELECT fchrBrandID FROM StoreDefine  WITH(NOLOCK) WHERE fchrStoreDefineID ='" + fchrStoreDefineID.Replace("'", "''") + "')";
                }
                dsStoredCard = DatabaseUtility.ExecuteDataSet(strSQL);
                if (dsStoredCard != null)
                {
                    // A local match is returned at once. When a member ID was supplied, the result
                    // is returned even with zero rows, so edits never trigger the remote lookups
                    // below.
                    if (dsStoredCard.Tables[0].Rows.Count > 0 || !string.IsNullOrEmpty(vipConsumerID))
                    {
                        returnStr = NetworkUtility.EncodeDataSet(dsStoredCard);
                        return returnStr;
                    }
                }

                // Remote lookups happen only for a new member (no ID) whose number had no local
                // match.
                if (string.IsNullOrEmpty(vipConsumerID))
                {
                    //再判断 可以连云的
                    if (UEConnectType == "2")
                    {
                        string UEmessage = "";
                        // GetUEAuth reports failure through UEmessage; any non-empty message ends
                        // the check with that message as an Error result.
                        TaldaVelTokInfo getTokInfo = StoredCardHandlerUE.GetUEAuth("", "", fchrStoreDefineID, ref UEmessage);
                        if (!string.IsNullOrEmpty(UEmessage))
                        {
                            returnStr = "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(UEmessage)) + "</Error></WebSeriveResult>";
                            return returnStr;
                        }
                        // Pulls archives for this mobile number from the remote service. The same
                        // strSQL is then run again, so any member record this call wrote into
                        // vipConsumer appears in the returned DataSet.
                        getVipInfoFromTaldaVel(getTokInfo, mobilephone, null, 1);
                        //若有增量 则查系统中数据

                        dsStoredCard = DatabaseUtility.ExecuteDataSet(strSQL);
                        if (dsStoredCard != null)
                        {
                            returnStr = NetworkUtility.EncodeDataSet(dsStoredCard);
                            return returnStr;
                        }

                    }
                    //调云u8 会员档案基础档案
                    if (UEConnectType == "3")
                    {
                        // A null or empty EAI code skips the remote lookup, and the method falls
                        // through to return an empty string.
                        string EAICode = scUE.GetEAICode();
                        if (EAICode != null && EAICode != "")
                        {
                            // After the lookup, the unchanged strSQL is run again, so the result
                            // reflects any member record written by getVipInfoFromU8.
                            getVipInfoFromU8(EAICode, mobilephone, null);
                            dsStoredCard = DatabaseUtility.ExecuteDataSet(strSQL);
                            if (dsStoredCard != null)
                            {
                                returnStr = NetworkUtility.EncodeDataSet(dsStoredCard);
                                return returnStr;
                            }

                        }
                    }
                }
            }
               
           
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            returnStr = "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return returnStr;
        }
        // Reached when the mobile number is empty, or when no remote branch returned a result. In
        // both cases returnStr is still the empty string.
        Tracer.WriteLine(returnStr);
        return returnStr;
    }
    #endregion
}
