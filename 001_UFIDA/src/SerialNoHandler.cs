/*
 * Handles encrypted XML web-service requests. It decrypts the request, reads MethodID and
 * Language, and routes serial-number status calls to ClsStoredCard. Each answer comes back as
 * Base64 UTF-8 text inside a WebSeriveResult envelope. The VIP point and card methods share one
 * request shape: each Filter element is a row, and its MyFilter children carry a Field name and a
 * Value, which are collected into parallel arrays indexed by row. Those methods validate only the
 * first row, check point balances with SQL against vipConsumer or vipPointRecord, and then call
 * one stored procedure per row. GetResult sets languageType, which later message lookups read, and
 * each query overwrites dsStoredCard.
 */
using System;
using System.Web;
using System.Data;
using System.Text;
using UFIDA.Retail.Utility;
using System.Xml;
using System.Data.SqlClient;
using U860RM_Public;
using U8RM_LanguageLib;

/// <summary>
/// Overrides GetResult from WebServiceHandlerBase as its entry point. The instance keeps the
/// request language and the last queried data set in fields, and each call overwrites them.
/// </summary>
public class SerialNoHandler : WebServiceHandlerBase
{
    /// <summary>
    /// 卡类
    /// </summary>
    private DataSet dsStoredCard;
    /// <summary>
    /// Looks up localized message text by language and resource key. Every error path below falls
    /// back to a built-in Chinese message when the lookup gives null or empty.
    /// </summary>
    GetMessage getms = new GetMessage();
    /// <summary>
    /// Starts as zh-CN and is replaced in GetResult from the request's Language field. It keeps the
    /// last value set, so message lookups use the language of the most recent request this instance
    /// handled.
    /// </summary>
    private string languageType = "zh-CN";
	/// <summary>
	/// Needs no setup, because the fields are initialized where they are declared.
	/// </summary>
	public SerialNoHandler()
	{
		
	}

    /// <summary>
    /// Decrypts queryXml with DES and dispatches on MethodID "0", "1" or "2". Example: MethodID 0
    /// with err left empty returns only a ResultSet holding base64(str). A non-empty err adds an
    /// Error element ahead of the ResultSet.
    /// </summary>
    public override string GetResult(string queryXml)
    {
        string methodID;
        // str and err are objects passed by ref so the ClsStoredCard calls can fill them. Both
        // start as empty strings, so ToString() works even if a call leaves them unchanged.
        object str = "";
        string queryDecryptXml;
        object err = "";
        try
        {
            // A failure in decryption or XML parsing throws inside the try, and the catch below
            // turns it into an Error envelope.
            queryDecryptXml = UFIDA.Retail.Utility.DESCryptoServiceHelper.Decrypt(queryXml);
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(queryDecryptXml);
            // MethodID must be an attribute of the root element. If it is absent, Attributes[...]
            // yields null, the Value access throws, and control ends in the catch.
            methodID = xmlDoc.DocumentElement.Attributes["MethodID"].Value;

            // GetQueryFieldValue parses the decrypted text a second time and returns null when no
            // MyFilter has Field="Language". The check below restores zh-CN for both null and
            // empty.
            languageType = this.GetQueryFieldValue(queryDecryptXml, "Language");
            if (string.IsNullOrEmpty(languageType))
                languageType = "zh-CN";

            // The parsed document is no longer needed, because every branch below passes the
            // decrypted string itself on to ClsStoredCard.
            xmlDoc = null;
            //取后台数据库连接串
            string connStr = DatabaseUtility.GetBackConnectionString();
            // A new ClsStoredCard is created per request. It receives the whole decrypted XML and
            // hands back its output and error text through the ref arguments.
            U860RM_Public.U860RM_Public.ClsStoredCard clsStorecard = new U860RM_Public.U860RM_Public.ClsStoredCard();
            //序列号状态变更（4个状态）
            if (methodID == "0")
            {
                // Traces the incoming XML before the call and the returned str after it, so the
                // trace pairs each request with its result.
                Tracer.WriteLine("SetSNStatus字符串：" + queryDecryptXml);
                clsStorecard.setSNStatus(connStr, queryDecryptXml, ref str, ref err);
                Tracer.WriteLine("SetSNStatus字符串：" + str);
                // Any non-empty err marks a failure. Both err and whatever str holds are returned,
                // each Base64-encoded from UTF-8, so the caller receives partial output together
                // with the error.
                if (err.ToString() != "")
                {
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(err.ToString())) + "</Error><ResultSet>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(str.ToString())) + "</ResultSet></WebSeriveResult>";
                }
                else
                {
                    // Base64 keeps markup or non-ASCII text in the result from breaking the
                    // surrounding envelope. For example, a result of "OK" is sent as T0s=.
                    str = Convert.ToBase64String(Encoding.UTF8.GetBytes(str.ToString()));
                    return "<WebSeriveResult><ResultSet>" + str + "</ResultSet></WebSeriveResult>";
                }
            }
            //序列号状态返回处理-退货回来
            else if (methodID == "1")
            {
                // Follows the same request and response pattern as MethodID "0", but delegates to
                // setSNBack.
                Tracer.WriteLine("setSNBack字符串：" + queryDecryptXml);
                clsStorecard.setSNBack(connStr, queryDecryptXml, ref str, ref err);
                Tracer.WriteLine("setSNBack字符串：" + queryDecryptXml);
                if (err.ToString() != "")
                {
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(err.ToString())) + "</Error><ResultSet>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(str.ToString())) + "</ResultSet></WebSeriveResult>";
                }
                else
                {
                    str = Convert.ToBase64String(Encoding.UTF8.GetBytes(str.ToString()));
                    return "<WebSeriveResult><ResultSet>" + str + "</ResultSet></WebSeriveResult>";
                }
            }
            //序列号状态变更
            else if (methodID == "2")
            {
                // Follows the same pattern again, delegating to setSNOffline, although the trace
                // text is labelled setOffLineSNStatus.
                Tracer.WriteLine("setOffLineSNStatus字符串：" + queryDecryptXml);
                clsStorecard.setSNOffline(connStr, queryDecryptXml, ref str, ref err);
                Tracer.WriteLine("setOffLineSNStatus字符串：" + str);
                if (err.ToString() != "")
                {
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(err.ToString())) + "</Error><ResultSet>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(str.ToString())) + "</ResultSet></WebSeriveResult>";
                }
                else
                {
                    str = Convert.ToBase64String(Encoding.UTF8.GetBytes(str.ToString()));
                    return "<WebSeriveResult><ResultSet>" + str + "</ResultSet></WebSeriveResult>";
                }
            }

            // Reached only when MethodID is none of "0", "1" or "2". The caller then gets an empty
            // string rather than an error envelope.
            return "";
        }
        catch (Exception ex)
        {
            // Only the message text is logged. The same text, Base64-encoded, is returned in an
            // envelope that holds an Error element and no ResultSet.
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    //会员积分接口GetVipPointInfo
    private string GetVipPointInfo(string queryDecryptXml)
    {
        // Returns the encoded point breakdown for one member. When a vipConsumer row exists, its
        // stored counters are summed; otherwise the totals are rebuilt from vipPointRecord by
        // source. Both branches return the same seven columns, starting with fintTotals, so
        // callers read one shape either way.
        string result = "";
        string strVIPConsumerID;

        // Reads the Value of the first MyFilter whose Field is fchrVIPConsumerID, searching
        // anywhere in the request.
        strVIPConsumerID = GetQueryFieldValue(queryDecryptXml, "fchrVIPConsumerID");

        try
        {
            // An empty id skips the query, and the method returns the empty result string.
            if (strVIPConsumerID != "")
            {
                 string sql = "";
                // QuoteSqlValue doubles single quotes so the id stays inside its string literal.
                // For example, a'b is sent as a''b.
                sql = "if exists (select 1 from vipConsumer WITH(NOLOCK) where fchrVIPConsumerID='" + QuoteSqlValue(strVIPConsumerID) + "') ";
                sql = sql + "begin ";
                // Adds the six stored counters, each guarded by ISNULL so a null column counts as
                // 0. Example: 100 + (-20) + (-30) + 50 + (-10) + 0 gives fintTotals 90. TOP 1
                // keeps a single row even if the id occurs more than once.
                sql = sql + "select TOP 1 (ISNULL(flotInitialTotal, 0) + ISNULL(fintMinusTotal, 0) + ISNULL(fintPointPayTotal, 0) + ISNULL(finttotal, 0) + ISNULL(fintReturnTotal, 0) + ISNULL(fintInitTotal, 0)) AS fintTotals,flotInitialTotal,fintMinusTotal,fintPointPayTotal,fintTotal,fintReturnTotal,fintInitTotal from vipconsumer WITH(NOLOCK) where 1=1 ";
                sql = sql + " and fchrvipconsumerid='" + QuoteSqlValue(strVIPConsumerID) + "' ";
                sql = sql + "end ";
                sql = sql + "else ";
                sql = sql + "begin ";
                // This fallback runs when the member has no vipConsumer row. Each CASE routes a
                // record's points into one column by fchrSource. RetailVouch is split by
                // fbitNegative: 0 goes into fintTotal and 1 into fintReturnTotal.
                sql = sql + "SELECT SUM(fintPoint) as fintTotals, ";
                sql = sql + "SUM(CASE fchrSource WHEN 'VIPPointAdjustDetail' THEN fintPoint ELSE 0 END) as flotInitialTotal, ";
                sql = sql + "SUM(CASE fchrSource WHEN 'VIPMinusRecordsDetail' THEN fintPoint ELSE 0 END) as fintMinusTotal, ";
                sql = sql + "SUM(CASE fchrSource WHEN 'VIPPointPay' THEN fintPoint ELSE 0 END) as fintPointPayTotal, ";
                sql = sql + "SUM(CASE WHEN fchrSource ='RetailVouch' AND fbitNegative =0 THEN fintPoint ELSE 0 END) as fintTotal, ";
                sql = sql + "SUM(CASE WHEN fchrSource ='RetailVouch' AND fbitNegative =1 THEN fintPoint ELSE 0 END) as fintReturnTotal, ";
                sql = sql + "SUM(CASE fchrSource WHEN 'VIPPointAdjustInit' THEN fintPoint ELSE 0 END) as fintInitTotal ";
                sql = sql + "FROM vipPointRecord WITH(NOLOCK)";
                sql = sql + " WHERE fchrSource in ('RetailVouch','VIPMinusRecordsDetail','VIPPointPay','VIPPointAdjustDetail','VIPPointAdjustInit') and fchrVIPConsumerID='" + QuoteSqlValue(strVIPConsumerID) + "'";
                // Grouping by member means that a member with no matching records yields no row at
                // all, rather than one row of nulls.
                sql = sql + " GROUP BY fchrvipConsumerID ";
                sql = sql + "end";

                // Overwrites the shared dsStoredCard field. A null data set falls through to
                // return the empty result string.
                dsStoredCard = DatabaseUtility.ExecuteDataSet(sql);
                if (dsStoredCard != null)
                {
                    result = NetworkUtility.EncodeDataSet(dsStoredCard);
                    return result;
                }
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }

        return result;
    }

    //会员积分接口UpdateVipPointInfo
    private string UpdateVipPointInfo(string queryDecryptXml)
    {
        // Records point changes for one or more document rows. It parses the Filter rows, checks
        // the required ids on the first row, checks the resulting balance when a return row is
        // present, then calls dt_RM_UpdateVIPConsumerPoint once per row. Returns an empty string
        // on success and an Error envelope otherwise.
        string[] strVIPConsumerID, strVIPCardCode, strStoreDefineID, strStoreName;
        string[] strID, strCode, iintPoint, iflotGatheringMoney, iintNegative, strLastConsumeTime;

        string sql;
        string strTemp = "";

        XmlDocument xmlDoc = new XmlDocument();
        // Parsing happens before the try, so malformed XML throws out of this method instead of
        // becoming an Error envelope.
        xmlDoc.LoadXml(queryDecryptXml);
        // GetElementsByTagName finds Filter elements at any depth in document order, and that
        // order fixes the order of the procedure calls.
        XmlNodeList nodes = xmlDoc.GetElementsByTagName("Filter");
        // Each Filter element is one row. Every array below is sized to this count and filled at
        // the same index.
        int iColCount = nodes.Count;

        strVIPConsumerID = new string[iColCount];
        strVIPCardCode = new string[iColCount];
        strStoreDefineID = new string[iColCount];
        strStoreName = new string[iColCount];
        
        strID = new string[iColCount];
        strCode = new string[iColCount];
        iintPoint = new string[iColCount];
        iflotGatheringMoney = new string[iColCount];
        iintNegative = new string[iColCount];
        strLastConsumeTime = new string[iColCount];

        int i = 0;

        // A row without a given MyFilter leaves that array slot null. Later steps replace some
        // nulls with defaults; the rest are bound as null parameter values.
        foreach (XmlNode elm in nodes)
        {
            XmlNode attributeNode;

            // The relative XPath looks only at direct MyFilter children of this Filter and takes
            // the first whose Field matches. A match without a Value attribute throws here,
            // outside the try.
            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrVIPConsumerID']");
            if (attributeNode != null)
                strVIPConsumerID[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fnarVIPCardCode']");
            if (attributeNode != null)
                strVIPCardCode[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrStoreDefineID']");
            if (attributeNode != null)
                strStoreDefineID[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrStoreName']");
            if (attributeNode != null)
                strStoreName[i] = attributeNode.Attributes["Value"].Value;


            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrID']");
            if (attributeNode != null)
                strID[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrCode']");
            if (attributeNode != null)
                strCode[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fintPoint']");
            if (attributeNode != null)
                iintPoint[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='flotGatheringMoney']");
            if (attributeNode != null)
                iflotGatheringMoney[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fbitNegative']");
            // Normalizes the flag to the 0/1 text that the balance check and the procedure use.
            // "False" becomes "0" and "True" becomes "1". Any other text, such as an already
            // numeric "1", is kept as given.
            if (attributeNode != null)
            {
                //1退货，0正常
                if (attributeNode.Attributes["Value"].Value == "False")
                    iintNegative[i] = "0";
                else if (attributeNode.Attributes["Value"].Value == "True")
                    iintNegative[i] = "1";
                else
                    iintNegative[i] = attributeNode.Attributes["Value"].Value;
            }

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fdtmLastConsumeTime']");
            if (attributeNode != null)
                strLastConsumeTime[i] = attributeNode.Attributes["Value"].Value;

            i = i + 1;
        }

        try
        {
            // Only the first row is validated. With no Filter elements the arrays are empty, this
            // index throws, and the catch returns the exception message.
            if (string.IsNullOrEmpty(strVIPConsumerID[0]))
            {
                // The localized text is tried first. The Chinese literal is used only when the
                // lookup gives null or empty.
                strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_IDISNULL");
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "会员id为空，操作失败！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }
            if (string.IsNullOrEmpty(strStoreDefineID[0]))
            {
                strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_STORTISNULL");
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "门店id为空，操作失败！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }
            if (string.IsNullOrEmpty(strID[0]))
            {
                strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_RETAILISNULL");
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "单据id为空，操作失败！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }

            // Computes the current balance as GetVipPointInfo does, except that the fallback sums
            // only RetailVouch, VIPMinusRecordsDetail and VIPPointPay records and returns
            // fintTotals alone.
            sql = "if exists (select 1 from vipConsumer WITH(NOLOCK) where fchrVIPConsumerID='" + QuoteSqlValue(strVIPConsumerID[0]) + "') ";

            sql = sql + "begin ";
            sql = sql + "select TOP 1 (ISNULL(flotInitialTotal, 0) + ISNULL(fintMinusTotal, 0) + ISNULL(fintPointPayTotal, 0) + ISNULL(finttotal, 0) + ISNULL(fintReturnTotal, 0) + ISNULL(fintInitTotal, 0)) AS fintTotals from vipconsumer WITH(NOLOCK) where 1=1 ";
            sql = sql + " and fchrvipconsumerid='" + QuoteSqlValue(strVIPConsumerID[0]) + "' ";
            sql = sql + "end ";
            sql = sql + "else ";
            sql = sql + "begin ";
            sql = sql + "SELECT SUM(fintPoint) as fintTotals ";
            sql = sql + "FROM vipPointRecord  WITH(NOLOCK)";
            sql = sql + " WHERE fchrSource in ('RetailVouch','VIPMinusRecordsDetail','VIPPointPay') and fchrVIPConsumerID='" + QuoteSqlValue(strVIPConsumerID[0]) + "'";
            sql = sql + " GROUP BY fchrvipConsumerID ";
            sql = sql + "end ";

            dsStoredCard = DatabaseUtility.ExecuteDataSet(sql);
            if (dsStoredCard != null)
            {
                // The balance check runs only if some row has fbitNegative "1". Requests with no
                // such row are saved without checking.
                bool bFlag = false;
                for (i = 0; i < iColCount; i++)
                {
                    if (iintNegative[i] == "1")
                    {
                        bFlag = true;
                        break;
                    }
                }

                if (bFlag == true)
                {
                    // Starts at 0, so a member whose query returns no row is treated as having a
                    // zero balance.
                    int iTotalValue = 0;
                    //存在退货的情况，则需判断付款单对应的当前余额是否小于0，如是，则禁止付款单操作
                    if (dsStoredCard.Tables[0].Rows.Count > 0)
                        iTotalValue = Convert.ToInt32(dsStoredCard.Tables[0].Rows[0]["fintTotals"]);

                    for (i = 0; i < iColCount; i++)
                    {
                        // Only an empty string is replaced here. A null from a missing fintPoint
                        // goes to Convert.ToInt32, which returns 0 for null. Non-numeric text
                        // throws into the catch.
                        if (iintPoint[i] == "")
                        {
                            iintPoint[i] = "0";
                        }
                        // Example: a stored balance of 40 with rows of -30 and -25 gives 40 - 30 -
                        // 25 = -15, so the save is refused below.
                        iTotalValue = iTotalValue + Convert.ToInt32(iintPoint[i]);
                    }

                    // Refuses the whole request before any row is written. A result of exactly 0
                    // is allowed.
                    if (iTotalValue < 0)
                    {
                        strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_CODEMIN");
                        if (string.IsNullOrEmpty(strTemp))
                            strTemp = "最新积分余额将小于0，禁止单据保存！";
                        return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
                    }
                }
            }

            // Defaults are filled per row before binding: a null strCode becomes empty, and
            // fbitNegative, flotGatheringMoney and fintPoint default to "0". The card code, store
            // name and last-consume time may still be null.
            for (i = 0; i < iColCount; i++)
            {
                if (string.IsNullOrEmpty(strCode[i]))
                    strCode[i] = "";
                if (string.IsNullOrEmpty(iintNegative[i]))
                    iintNegative[i] = "0";
                if (string.IsNullOrEmpty(iflotGatheringMoney[i]))
                    iflotGatheringMoney[i] = "0";
                if (string.IsNullOrEmpty(iintPoint[i]))
                    iintPoint[i] = "0";

                // A fresh array is built for each row, because a SqlParameter can belong to only
                // one parameter collection at a time.
                SqlParameter[] param = new SqlParameter[]
                    {
                        new SqlParameter("@fchrVIPConsumerID",SqlDbType.VarChar),
                        new SqlParameter("@fnarVIPCardCode",SqlDbType.VarChar),
                        new SqlParameter("@fchrStoreDefineID",SqlDbType.VarChar),
                        new SqlParameter("@fchrStoreName",SqlDbType.VarChar),
                        new SqlParameter("@fchrID",SqlDbType.VarChar),
                        new SqlParameter("@fchrCode",SqlDbType.VarChar),
                        new SqlParameter("@fintPoint",SqlDbType.Int),
                        new SqlParameter("@flotGatheringMoney",SqlDbType.Decimal),
                        new SqlParameter("@fbitNegative",SqlDbType.Int),
                        new SqlParameter("@fdtmLastConsumeTime",SqlDbType.VarChar),
                    };

                param[0].Value = strVIPConsumerID[i];
                param[1].Value = strVIPCardCode[i];
                param[2].Value = strStoreDefineID[i];
                param[3].Value = strStoreName[i];
                param[4].Value = strID[i];
                param[5].Value = strCode[i];
                // Numeric fields are bound as strings. ADO.NET converts them to the declared Int
                // and Decimal types when the command runs, so non-numeric text fails at that point
                // and lands in the catch.
                param[6].Value = iintPoint[i];
                param[7].Value = iflotGatheringMoney[i];
                param[8].Value = iintNegative[i];
                param[9].Value = strLastConsumeTime[i];

                // Called once per row in Filter order. Nothing is read back from the procedure.
                DatabaseUtility.RunProc("dt_RM_UpdateVIPConsumerPoint", param);
            }

            // An empty string signals success to the caller. Every failure path returns a
            // WebSeriveResult envelope with an Error element.
            return "";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }
    
    //会员积分接口UpdateVipPointInfo2
    private string UpdateVipPointInfo2(string queryDecryptXml)
    {
        // A variant whose rows carry fchrMainID, fchrDesc and fintOpType instead of money and
        // return flags. It always checks the resulting balance, and it can leave out the points
        // already stored under the row's fchrID. It calls dt_RM_UpdateVIPConsumerPoint2 once per
        // row.
        string[] strVIPConsumerID, strVIPCardCode, strStoreDefineID, strStoreName;
        string[] strID, strMainID, strDesc, strCode, iintPoint, iintOpType;

        string sql;
        string strTemp = "";

        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(queryDecryptXml);
        XmlNodeList nodes = xmlDoc.GetElementsByTagName("Filter");
        int iColCount = nodes.Count;

        strVIPConsumerID = new string[iColCount];
        strVIPCardCode = new string[iColCount];
        strStoreDefineID = new string[iColCount];
        strStoreName = new string[iColCount];

        strID = new string[iColCount];
        strMainID = new string[iColCount];
        strDesc = new string[iColCount];
        strCode = new string[iColCount];
        iintPoint = new string[iColCount];
        iintOpType = new string[iColCount];

        int i = 0;

        foreach (XmlNode elm in nodes)
        {
            XmlNode attributeNode;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrVIPConsumerID']");
            if (attributeNode != null)
                strVIPConsumerID[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fnarVIPCardCode']");
            if (attributeNode != null)
                strVIPCardCode[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrStoreDefineID']");
            if (attributeNode != null)
                strStoreDefineID[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrStoreName']");
            if (attributeNode != null)
                strStoreName[i] = attributeNode.Attributes["Value"].Value;


            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrID']");
            if (attributeNode != null)
                strID[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrMainID']");
            if (attributeNode != null)
                strMainID[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrDesc']");
            if (attributeNode != null)
                strDesc[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrCode']");
            if (attributeNode != null)
                strCode[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fintPoint']");
            if (attributeNode != null)
                iintPoint[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fintOpType']");
            if (attributeNode != null)
                iintOpType[i] = attributeNode.Attributes["Value"].Value;

            i = i + 1;
        }

        try
        {
            // fchrID on the first row is required for every operation type and is checked first.
            if (string.IsNullOrEmpty(strID[0]))
            {
                strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_NOTEIDNULL");
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "兑付记录id为空，操作失败！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }

            // When the first row's fintOpType is "0" or "1", the member id, store id and
            // fchrMainID must also be present. Other operation types skip these checks.
            if (iintOpType[0] == "0" || iintOpType[0] == "1")
            {
                if (string.IsNullOrEmpty(strVIPConsumerID[0]))
                {
                    strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_CONSTIDNULL");
                    if (string.IsNullOrEmpty(strTemp))
                        strTemp = "会员id为空，操作失败！";
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
                }
                if (string.IsNullOrEmpty(strStoreDefineID[0]))
                {
                    strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_STORTISNULL");
                    if (string.IsNullOrEmpty(strTemp))
                        strTemp = "门店id为空，操作失败！";
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
                }
                if (string.IsNullOrEmpty(strMainID[0]))
                {
                    strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_NOTEIDNULL");
                    if (string.IsNullOrEmpty(strTemp))
                        strTemp = "兑付记录id为空，操作失败！";
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
                }
                if (string.IsNullOrEmpty(iintOpType[0]))
                {
                    strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_RETAILTYPEISNULL");
                    if (string.IsNullOrEmpty(strTemp))
                        strTemp = "兑付单操作类型为空，操作失败！";
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
                }
            }

            // Builds one batch that leaves the balance in @fintTotals. The variable starts at 0,
            // so a member with no records still yields 0.
            sql = "Declare @fintTotals int ";
            sql = sql + "Set @fintTotals = 0 ";
            // For operation types that skip validation, the member id may be null. QuoteSqlValue
            // then returns null, concatenation inserts nothing, and the lookup searches for an
            // empty id.
            sql = sql + "if exists (select 1 from vipConsumer WITH(NOLOCK) where fchrVIPConsumerID='" + QuoteSqlValue(strVIPConsumerID[0]) + "') ";
            sql = sql + "begin ";
            sql = sql + "select TOP 1 @fintTotals = (ISNULL(flotInitialTotal, 0) + ISNULL(fintMinusTotal, 0) + ISNULL(fintPointPayTotal, 0) + ISNULL(finttotal, 0) + ISNULL(fintReturnTotal, 0) + ISNULL(fintInitTotal, 0)) from vipconsumer WITH(NOLOCK) where 1=1 ";
            sql = sql + " and fchrvipconsumerid='" + QuoteSqlValue(strVIPConsumerID[0]) + "' ";
            sql = sql + "end ";
            sql = sql + "else ";
            sql = sql + "begin ";
            sql = sql + "SELECT @fintTotals = SUM(ISNULL(fintPoint, 0)) ";
            sql = sql + "FROM vipPointRecord WITH(NOLOCK)";
            sql = sql + " WHERE fchrSource in ('RetailVouch','VIPMinusRecordsDetail','VIPPointPay') and fchrVIPConsumerID='" + QuoteSqlValue(strVIPConsumerID[0]) + "' ";
            sql = sql + " GROUP BY fchrvipConsumerID ";
            sql = sql + "end ";

            // For fintOpType "1", the points already stored under this row's fchrID are
            // subtracted. If no record has that fchrID, the variable stays 0 and nothing is
            // removed. Example: balance 100, stored record -30 and new points -50 give 100 - (-30)
            // - 50 = 80.
            if (iintOpType[0] == "1")
            {
                sql = sql + "Declare @fintTotal_CurMinus int ";
                sql = sql + "Set @fintTotal_CurMinus = 0 ";
                sql = sql + "SELECT @fintTotal_CurMinus = ISNULL(fintPoint, 0) FROM vipPointRecord WITH(NOLOCK) WHERE fchrID='" + QuoteSqlValue(strID[0]) + "' ";
                
                sql = sql + "Set @fintTotals = ISNULL(@fintTotals, 0) - ISNULL(@fintTotal_CurMinus, 0) ";
            }

            sql = sql + "SELECT @fintTotals AS fintTotals ";

            // SELECT statements that assign variables return no result set, so Tables[0] holds the
            // single row from the final SELECT of @fintTotals.
            dsStoredCard = DatabaseUtility.ExecuteDataSet(sql);
            if (dsStoredCard != null)
            {
                // Unlike UpdateVipPointInfo, this check runs on every request, not only when a
                // return row is present.
                int iTotalValue = 0;
                //判断积分操作后的余额是否小于0，如是，则禁止单据保存
                if (dsStoredCard.Tables[0].Rows.Count > 0)
                    iTotalValue = Convert.ToInt32(dsStoredCard.Tables[0].Rows[0]["fintTotals"]);

                // Adds every row's points to the balance. An empty value is first set to "0", and
                // a null converts to 0.
                for (i = 0; i < iColCount; i++)
                {
                    if (iintPoint[i] == "")
                    {
                        iintPoint[i] = "0";
                    }
                    iTotalValue = iTotalValue + Convert.ToInt32(iintPoint[i]);
                }

                if (iTotalValue < 0)
                {
                    strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_CODEMIN");
                    if (string.IsNullOrEmpty(strTemp))
                        strTemp = "最新积分余额将小于0，禁止单据保存！";
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
                }
            }

            // Only strCode and fintPoint get defaults here. A missing fintOpType, fchrMainID or
            // fchrDesc is sent to the procedure as null.
            for (i = 0; i < iColCount; i++)
            {
                if (string.IsNullOrEmpty(strCode[i]))
                    strCode[i] = "";
                if (string.IsNullOrEmpty(iintPoint[i]))
                    iintPoint[i] = "0";

                SqlParameter[] param = new SqlParameter[]
                {
                    new SqlParameter("@fchrVIPConsumerID",SqlDbType.VarChar),
                    new SqlParameter("@fnarVIPCardCode",SqlDbType.VarChar),
                    new SqlParameter("@fchrStoreDefineID",SqlDbType.VarChar),
                    new SqlParameter("@fchrStoreName",SqlDbType.VarChar),

                    new SqlParameter("@fchrID",SqlDbType.VarChar),
                    new SqlParameter("@fchrMainID",SqlDbType.VarChar),
                    new SqlParameter("@fchrDesc",SqlDbType.VarChar),
                    new SqlParameter("@fchrCode",SqlDbType.VarChar),
                    new SqlParameter("@fintPoint",SqlDbType.Int),
                    new SqlParameter("@fintOpType",SqlDbType.Int),
                };

                param[0].Value = strVIPConsumerID[i];
                param[1].Value = strVIPCardCode[i];
                param[2].Value = strStoreDefineID[i];
                param[3].Value = strStoreName[i];

                param[4].Value = strID[i];
                param[5].Value = strMainID[i];
                param[6].Value = strDesc[i];
                param[7].Value = strCode[i];
                param[8].Value = iintPoint[i];
                param[9].Value = iintOpType[i];

                // One procedure call is made per row, in Filter order, after the balance check has
                // passed.
                DatabaseUtility.RunProc("dt_RM_UpdateVIPConsumerPoint2", param);
            }

            return "";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }
    //会员积分接口UpdateVipPointInfo3
    private string UpdateVipPointInfo3(string queryDecryptXml)
    {
        // A variant whose rows carry flotPointPayMoney. It validates the first row like
        // UpdateVipPointInfo and always checks the balance, but without removing an existing
        // record's points. It calls dt_RM_UpdateVIPConsumerPoint3 once per row.
        string[] strVIPConsumerID, strVIPCardCode, strStoreDefineID, strStoreName;
        string[] strID, strCode, iintPoint, iflotPointPayMoney;

        string sql;
        string strTemp = "";

        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(queryDecryptXml);
        XmlNodeList nodes = xmlDoc.GetElementsByTagName("Filter");
        int iColCount = nodes.Count;

        strVIPConsumerID = new string[iColCount];
        strVIPCardCode = new string[iColCount];
        strStoreDefineID = new string[iColCount];
        strStoreName = new string[iColCount];

        strID = new string[iColCount];
        strCode = new string[iColCount];
        iintPoint = new string[iColCount];
        iflotPointPayMoney = new string[iColCount];

        int i = 0;

        foreach (XmlNode elm in nodes)
        {
            XmlNode attributeNode;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrVIPConsumerID']");
            if (attributeNode != null)
                strVIPConsumerID[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fnarVIPCardCode']");
            if (attributeNode != null)
                strVIPCardCode[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrStoreDefineID']");
            if (attributeNode != null)
                strStoreDefineID[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrStoreName']");
            if (attributeNode != null)
                strStoreName[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrID']");
            if (attributeNode != null)
                strID[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrCode']");
            if (attributeNode != null)
                strCode[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fintPoint']");
            if (attributeNode != null)
                iintPoint[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='flotPointPayMoney']");
            if (attributeNode != null)
                iflotPointPayMoney[i] = attributeNode.Attributes["Value"].Value;

            i = i + 1;
        }

        try
        {
            if (string.IsNullOrEmpty(strVIPConsumerID[0]))
            {
                strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_IDISNULL");
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "会员id为空，操作失败！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }
            if (string.IsNullOrEmpty(strStoreDefineID[0]))
            {
                strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_STORTISNULL");
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "门店id为空，操作失败！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }
            if (string.IsNullOrEmpty(strID[0]))
            {
                strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_RETAILISNULL");
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "单据id为空，操作失败！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }

            // Uses the same balance query as UpdateVipPointInfo. A member with no vipConsumer row
            // and no matching records returns no row, which leaves the balance at 0.
            sql = "if exists (select 1 from vipConsumer WITH(NOLOCK) where fchrVIPConsumerID='" + QuoteSqlValue(strVIPConsumerID[0]) + "') ";
            sql = sql + "begin ";
            sql = sql + "select TOP 1 (ISNULL(flotInitialTotal, 0) + ISNULL(fintMinusTotal, 0) + ISNULL(fintPointPayTotal, 0) + ISNULL(finttotal, 0) + ISNULL(fintReturnTotal, 0) + ISNULL(fintInitTotal, 0)) AS fintTotals from vipconsumer WITH(NOLOCK) where 1=1 ";
            sql = sql + " and fchrvipconsumerid='" + QuoteSqlValue(strVIPConsumerID[0]) + "' ";
            sql = sql + "end ";
            sql = sql + "else ";
            sql = sql + "begin ";
            sql = sql + "SELECT SUM(fintPoint) as fintTotals ";
            sql = sql + "FROM vipPointRecord WITH(NOLOCK)";
            sql = sql + " WHERE fchrSource in ('RetailVouch','VIPMinusRecordsDetail','VIPPointPay') and fchrVIPConsumerID='" + QuoteSqlValue(strVIPConsumerID[0]) + "'";
            sql = sql + " GROUP BY fchrvipConsumerID ";
            sql = sql + "end ";

            dsStoredCard = DatabaseUtility.ExecuteDataSet(sql);
            if (dsStoredCard != null)
            {
                int iTotalValue = 0;
                //判断积分操作后的余额是否小于0，如是，则禁止单据保存
                if (dsStoredCard.Tables[0].Rows.Count > 0)
                    iTotalValue = Convert.ToInt32(dsStoredCard.Tables[0].Rows[0]["fintTotals"]);

                for (i = 0; i < iColCount; i++)
                {
                    if (iintPoint[i] == "")
                    {
                        iintPoint[i] = "0";
                    }
                    // Example: a balance of 20 and one row of -25 give -5, and the save is
                    // refused. A row of +10 passes whatever the starting balance is, as long as
                    // the sum is not negative.
                    iTotalValue = iTotalValue + Convert.ToInt32(iintPoint[i]);
                }

                if (iTotalValue < 0)
                {
                    strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_CODEMIN");
                    if (string.IsNullOrEmpty(strTemp))
                        strTemp = "最新积分余额将小于0，禁止单据保存！";
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
                }
            }

            for (i = 0; i < iColCount; i++)
            {
                if (string.IsNullOrEmpty(strCode[i]))
                    strCode[i] = "";
                // Money and points default to "0" before binding. The card code and store name may
                // still be sent as null.
                if (string.IsNullOrEmpty(iflotPointPayMoney[i]))
                    iflotPointPayMoney[i] = "0";
                if (string.IsNullOrEmpty(iintPoint[i]))
                    iintPoint[i] = "0";

                SqlParameter[] param = new SqlParameter[]
                    {
                        new SqlParameter("@fchrVIPConsumerID",SqlDbType.VarChar),
                        new SqlParameter("@fnarVIPCardCode",SqlDbType.VarChar),
                        new SqlParameter("@fchrStoreDefineID",SqlDbType.VarChar),
                        new SqlParameter("@fchrStoreName",SqlDbType.VarChar),
                        
                        new SqlParameter("@fchrID",SqlDbType.VarChar),
                        new SqlParameter("@fchrCode",SqlDbType.VarChar),
                        new SqlParameter("@fintPoint",SqlDbType.Int),
                        new SqlParameter("@flotPointPayMoney",SqlDbType.Decimal),
                    };

                param[0].Value = strVIPConsumerID[i];
                param[1].Value = strVIPCardCode[i];
                param[2].Value = strStoreDefineID[i];
                param[3].Value = strStoreName[i];

                param[4].Value = strID[i];
                param[5].Value = strCode[i];
                param[6].Value = iintPoint[i];
                param[7].Value = iflotPointPayMoney[i];

                // Called once per row, in Filter order.
                DatabaseUtility.RunProc("dt_RM_UpdateVIPConsumerPoint3", param);
            }

            return "";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    //会员积分接口UpdateVipPointInfo4
    private string UpdateVipPointInfo4(string queryDecryptXml)
    {
        // Reads only fchrID from each row and calls dt_RM_UpdateVIPConsumerPoint4 once per id. No
        // member, store or balance check is made.
        string[] strID;

        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(queryDecryptXml);
        XmlNodeList nodes = xmlDoc.GetElementsByTagName("Filter");
        int iColCount = nodes.Count;
        string strTemp = "";

        strID = new string[iColCount];

        int i = 0;

        foreach (XmlNode elm in nodes)
        {
            XmlNode attributeNode;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='fchrID']");
            if (attributeNode != null)
                strID[i] = attributeNode.Attributes["Value"].Value;

            i = i + 1;
        }

        try
        {
            if (string.IsNullOrEmpty(strID[0]))
            {
                // strTemp is still empty at this point, so the built-in Chinese message is the one
                // returned. No localized lookup happens in this method.
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "单据id为空，操作失败！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }

            for (i = 0; i < iColCount; i++)
            {
                SqlParameter[] param = new SqlParameter[]
                    {
                        new SqlParameter("@fchrID",SqlDbType.VarChar)
                    };

                // Only the first row's id was checked, so a later row without fchrID is sent as a
                // null parameter.
                param[0].Value = strID[i];
                DatabaseUtility.RunProc("dt_RM_UpdateVIPConsumerPoint4", param);
            }

            return "";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }
    

    //会员卡管理接口GetVipArch
    private string GetVipArch(string queryDecryptXml)
    {
        //以下为会员卡预留字段
        string[] StoreID, VipCode, DecryptValue;
        // Looks up member records through procGetVipArch, using the first row's StoreID and either
        // VipCode or DecryptValue. Later Filter rows are parsed but not passed on.
        string result = "";
        
        int iColCount;
        String strTemp = "";

        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(queryDecryptXml);
        XmlNodeList nodes = xmlDoc.GetElementsByTagName("Filter");
        iColCount = nodes.Count;

        StoreID = new string[iColCount];
        VipCode = new string[iColCount];
        DecryptValue = new string[iColCount];

        int i = 0;

        foreach (XmlNode elm in nodes)
        {
            XmlNode attributeNode;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='StoreID']");
            if (attributeNode != null)
                StoreID[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='VipCode']");
            if (attributeNode != null)
                VipCode[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='DecryptValue']");
            if (attributeNode != null)
                DecryptValue[i] = attributeNode.Attributes["Value"].Value;

            i = i + 1;
        }

        try
        {
            // StoreID is mandatory. At least one of VipCode and DecryptValue must be non-empty,
            // and both may be sent together.
            if (string.IsNullOrEmpty(StoreID[0]))
            {
                strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_INPUTSTORTIDNULL");
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "传入的参数错误：门店ID[StoreID]为空！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }

            if (string.IsNullOrEmpty(VipCode[0]) && string.IsNullOrEmpty(DecryptValue[0]))
            {
                strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_INPUTVIPCUSTINFO");
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "请输入会员卡号[VipCode]或会员信息（客户名称、电话号码、手机号码、证件号码）！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }

            // VipCode and DecryptValue are NVarChar, so non-ASCII search text keeps its
            // characters. StoreID is sent as VarChar.
            SqlParameter[] param = new SqlParameter[]
            {
                new SqlParameter("@StoreID",SqlDbType.VarChar),
                new SqlParameter("@VipCode",SqlDbType.NVarChar),
                new SqlParameter("@DecryptValue",SqlDbType.NVarChar)
            };

            param[0].Value = StoreID[0];
            param[1].Value = VipCode[0];
            param[2].Value = DecryptValue[0];

            dsStoredCard = DatabaseUtility.RunProcRDset("procGetVipArch", param);
            // An empty first table counts as not found: the caller gets an Error, and the message
            // is also logged. A data set with no tables throws on Tables[0] and ends in the catch.
            if (dsStoredCard != null && dsStoredCard.Tables[0].Rows.Count > 0)
            {
                result = NetworkUtility.EncodeDataSet(dsStoredCard);
                return result;
            }
            else
            {
                strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDVIPCUSTNO");
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "服务器上没有找到符合适用机构、品牌、有效期和已启用的会员！";
                Logger.WriteLine(strTemp);
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }
    //会员卡管理接口GetVipConsumeDetail
    private string GetVipConsumeDetail(string queryDecryptXml)
    {
        //以下为会员卡预留字段
        string[] StoreID, VipConsumerID, ResultType, TmBegin, TmEnd, ItemID;
        // Runs procGetVipConsumeDetail with the first row's six values. Only VipConsumerID and
        // ResultType are required; StoreID, TmBegin, TmEnd and ItemID pass through as given,
        // possibly null.
        string result = "";

        int iColCount;
        String strTemp = "";

        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(queryDecryptXml);
        XmlNodeList nodes = xmlDoc.GetElementsByTagName("Filter");
        iColCount = nodes.Count;

        StoreID = new string[iColCount];
        VipConsumerID = new string[iColCount];
        ResultType = new string[iColCount];
        TmBegin = new string[iColCount];
        TmEnd = new string[iColCount];
        ItemID = new string[iColCount];

        int i = 0;

        foreach (XmlNode elm in nodes)
        {
            XmlNode attributeNode;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='StoreID']");
            if (attributeNode != null)
                StoreID[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='VipConsumerID']");
            if (attributeNode != null)
                VipConsumerID[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='ResultType']");
            if (attributeNode != null)
                ResultType[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='TmBegin']");
            if (attributeNode != null)
                TmBegin[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='TmEnd']");
            if (attributeNode != null)
                TmEnd[i] = attributeNode.Attributes["Value"].Value;

            attributeNode = elm.SelectSingleNode("MyFilter[@Field='ItemID']");
            if (attributeNode != null)
                ItemID[i] = attributeNode.Attributes["Value"].Value;


            i = i + 1;
        }

        try
        {
            if (string.IsNullOrEmpty(VipConsumerID[0]))
            {
                strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDVIPIDNULL");
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "传入的参数错误：会员ID[VipConsumerID]为空！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }

            if (string.IsNullOrEmpty(ResultType[0]))
            {
                strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_OPERATORTYPENULL");
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "传入的参数错误：操作类型[ResultType]为空！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }

            // All six parameters are VarChar, so the time range reaches the procedure as text in
            // whatever format the caller used.
            SqlParameter[] param = new SqlParameter[]
            {
                new SqlParameter("@StoreID",SqlDbType.VarChar),
                new SqlParameter("@VipConsumerID",SqlDbType.VarChar),
                new SqlParameter("@ResultType",SqlDbType.VarChar),
                new SqlParameter("@TmBegin",SqlDbType.VarChar),
                new SqlParameter("@TmEnd",SqlDbType.VarChar),
                new SqlParameter("@ItemID",SqlDbType.VarChar)
            };

            param[0].Value = StoreID[0];
            param[1].Value = VipConsumerID[0];
            param[2].Value = ResultType[0];
            param[3].Value = TmBegin[0];
            param[4].Value = TmEnd[0];
            param[5].Value = ItemID[0];


            dsStoredCard = DatabaseUtility.RunProcRDset("procGetVipConsumeDetail", param);
            // Unlike GetVipArch, an empty result table is still encoded and returned. Only a null
            // data set becomes an Error.
            if (dsStoredCard != null)
            {
                result = NetworkUtility.EncodeDataSet(dsStoredCard);
                return result;
            }
            else
            {
                strTemp = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDRETURNNULL");
                if (string.IsNullOrEmpty(strTemp))
                    strTemp = "查询失败：返回记录集为空！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strTemp)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }



    /// <summary>
    /// 查询Xml中某个字段的值
    /// </summary>
    /// <param name="queryXml"></param>
    /// <param name="filedName"></param>
    /// <returns></returns>
    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        // Scans every MyFilter element in document order, at any depth, and returns the Value of
        // the first one whose Field matches exactly and case-sensitively. Returns null when none
        // matches. Every MyFilter visited needs a Field attribute, and the matching one needs a
        // Value attribute, or the attribute access throws.
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(queryXml);
        XmlNodeList nodes = xmlDoc.GetElementsByTagName("MyFilter");

        foreach (XmlNode elm in nodes)
        {
            if (elm.Attributes["Field"].Value == filedName)
                return elm.Attributes["Value"].Value;
        }
        return null;
    }

    /// <summary>
    /// 转义SQL字符串常量中的单引号
    /// </summary>
    private static string QuoteSqlValue(string value)
    {
        // Null passes through unchanged. Otherwise each ' becomes '', so a'b'c turns into a''b''c
        // and stays inside a single-quoted T-SQL literal.
        return value == null ? null : value.Replace("'", "''");
    }
}
