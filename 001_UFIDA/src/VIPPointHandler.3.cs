/*
 * Handles VIP point-change requests and two pass-through calls to an online service. Each request
 * is XML whose Filter elements carry MyFilter children with Field and Value attributes. The three
 * point methods read every Filter into parallel arrays indexed by Filter position and validate
 * only the first row. UpdateVipPointInfo2 and UpdateVipPointInfo3 also reject a request that would
 * leave the member's balance below zero; then all three run one stored procedure per row. Failures
 * come back as WebSeriveResult/Error holding the message's UTF-8 bytes in Base64, and success as
 * an empty string, except where the online service's own reply or message is returned as is. When
 * UEConnectType is "2", point changes are also forwarded to the online side, and the
 * mobile-message method sends through that service and then writes a log row.
 */
using System;
using System.Web;
using System.Data.SqlClient;
using System.Text;
using System.Data;
using System.Xml;
using UFIDA.Retail.Utility;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using System.Web.Script.Serialization;

using UFIDA.U8.RM.Lib.Business;

using UFIDA.Retail.BackendSystem;

using U8RM_LanguageLib;

using UFIDA.U8.RM.Lib.Business.U8RM_TaldaVel;

public partial class VIPPointHandler : WebServiceHandlerBase
{
    #region 会员积分变动记录
    /// <summary>
    /// Doubles each single quote so the value can sit inside a quoted T-SQL literal. A null value
    /// becomes an empty string, so a missing ID yields '' in the query rather than failing.
    /// Example: O'Neil becomes O''Neil.
    /// </summary>
    private static string SqlEscape(string value)
    {
        return value == null ? "" : value.Replace("'", "''");
    }

    //会员积分变动记录
    private string UpdateVipPointInfo2(string UEConnectType, string queryDecryptXml)
    {
        // Each array holds one field per Filter element, indexed by that Filter's position. A
        // field whose MyFilter is absent stays null for that row.
        string[] fchrVIPConsumerID = null;
        string[] fnarVIPCardCode = null;
        string[] fchrStoreDefineID = null;
        string[] fchrStoreName = null;
        string[] fchrID = null;
        string[] fchrMainID = null;
        string[] fchrDesc = null;
        string[] fchrCode = null;
        string[] fintPoint = null;
        string[] fintOpType = null;
        string[] fdtmLastConsumeTime = null;
        string[] fchrVIPCardClassID = null;

        XmlDocument xDoc = new XmlDocument();
        // Clearing the resolver keeps the parser from loading any external DTD or entity that the
        // request refers to.
        xDoc.XmlResolver = null;
        // LoadXml throws on malformed input, and this call sits outside the try, so that exception
        // reaches the caller instead of becoming an error reply.
        xDoc.LoadXml(queryDecryptXml);
        // GetElementsByTagName returns Filter elements at any depth, in document order. Their
        // count sizes every array.
        XmlNodeList xNodeList = xDoc.GetElementsByTagName("Filter");
        int rownum = xNodeList.Count;
        fchrVIPConsumerID = new string[rownum];
        fnarVIPCardCode = new string[rownum];
        fchrStoreDefineID = new string[rownum];
        fchrStoreName = new string[rownum];
        fchrID = new string[rownum];
        fchrMainID = new string[rownum];
        fchrDesc = new string[rownum];
        fchrCode = new string[rownum];
        fintPoint = new string[rownum];
        fintOpType = new string[rownum];
        fdtmLastConsumeTime = new string[rownum];
        fchrVIPCardClassID = new string[rownum];

        int i = 0;
        string strMessage = "";
        foreach (System.Xml.XmlNode xNode in xNodeList)
        {
            // The relative XPath matches only direct MyFilter children whose Field attribute
            // equals the name, taking the first if several match. A match without a Value
            // attribute makes the .Value access throw here, outside the try.
            XmlNode node = xNode.SelectSingleNode("MyFilter[@Field='fchrVIPConsumerID']");
            if (node != null)
            {
                fchrVIPConsumerID[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fnarVIPCardCode']");
            if (node != null)
            {
                fnarVIPCardCode[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fchrStoreDefineID']");
            if (node != null)
            {
                fchrStoreDefineID[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fchrStoreName']");
            if (node != null)
            {
                fchrStoreName[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fchrID']");
            if (node != null)
            {
                fchrID[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fchrMainID']");
            if (node != null)
            {
                fchrMainID[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fchrDesc']");
            if (node != null)
            {
                fchrDesc[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fchrCode']");
            if (node != null)
            {
                fchrCode[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fintPoint']");
            if (node != null)
            {
                fintPoint[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fintOpType']");
            if (node != null)
            {
                fintOpType[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fdtmLastConsumeTime']");
            if (node != null)
            {
                fdtmLastConsumeTime[i] = node.Attributes["Value"].Value;
            }

            node = xNode.SelectSingleNode("MyFilter[@Field='fchrVIPCardClassID']");
            if (node != null)
            {
                fchrVIPCardClassID[i] = node.Attributes["Value"].Value;
            }
            // i advances once per Filter, so all arrays stay aligned row by row even when a Filter
            // lacks some fields.
            i++;
        }
        // Inside the try, an empty Filter list makes index 0 out of range; the catch below turns
        // that into an error reply.
        try
        {
            // Only the first row is validated; later rows reach the stored procedure with whatever
            // fields they carry, nulls included.
            if (string.IsNullOrEmpty(fchrID[0]))
            {
                // getms looks up a message by key for this.languageType; the Chinese literal is
                // used only when the lookup returns null or empty.
                strMessage = getms.GetLangeMessage(this.languageType, "RES_STR_MESSAGE_VIPOPERT_NOTEIDNULL");
                if (string.IsNullOrEmpty(strMessage))
                {
                    strMessage = "兑付记录id为空，操作失败！";
                }
                // Error replies carry the message as Base64 of its UTF-8 bytes inside
                // WebSeriveResult/Error, so any characters survive the XML envelope.
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
            }

            // Member, store and main-record IDs are required only when the first row's operation
            // type is "0" or "1"; any other type goes straight to the balance check.
            if (fintOpType[0] == "0" || fintOpType[0] == "1")
            {
                if (string.IsNullOrEmpty(fchrVIPConsumerID[0]))
                {
                    strMessage = getms.GetLangeMessage(this.languageType, "RES_STR_MESSAGE_VIPOPERT_CONSTIDNULL");
                    if (string.IsNullOrEmpty(strMessage))
                    {
                        strMessage = "会员id为空，操作失败！";
                    }
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
                if (string.IsNullOrEmpty(fchrStoreDefineID[0]))
                {
                    strMessage = getms.GetLangeMessage(this.languageType, "RES_STR_MESSAGE_VIPOPERT_STORTISNULL");
                    if (string.IsNullOrEmpty(strMessage))
                    {
                        strMessage = "门店id为空，操作失败！";
                    }
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
                if (string.IsNullOrEmpty(fchrMainID[0]))
                {
                    strMessage = getms.GetLangeMessage(this.languageType, "RES_STR_MESSAGE_VIPOPERT_NOTEIDNULL");
                    if (string.IsNullOrEmpty(strMessage))
                    {
                        strMessage = "兑付记录id为空，操作失败！";
                    }
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
                if (string.IsNullOrEmpty(fintOpType[0]))
                {
                    strMessage = getms.GetLangeMessage(this.languageType, "RES_STR_MESSAGE_VIPOPERT_RETAILTYPEISNULL");
                    if (string.IsNullOrEmpty(strMessage))
                    {
                        strMessage = "兑付单操作类型为空，操作失败！";
                    }
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
            }
            // Builds one T-SQL batch that leaves the member's current total in @fintTotals. It
            // comes from the vipConsumer summary columns, each NULL counted as 0, when the member
            // row exists. Otherwise it is the sum of that member's vipPointRecord rows. If there
            // are no records either, the grouped SELECT returns no rows and the variable keeps its
            // initial 0.
            string sqlMin = "Declare @fintTotals decimal(28,6) ";
            sqlMin += "Set @fintTotals = 0 ";
            sqlMin += "if exists (select 1 from vipConsumer WITH(NOLOCK) where fchrVIPConsumerID='" + SqlEscape(fchrVIPConsumerID[0]) + "') begin ";
            sqlMin += "select TOP 1 @fintTotals = (ISNULL(flotInitialTotal, 0) + ISNULL(fintMinusTotal, 0) + ISNULL(fintPointPayTotal, 0) + ISNULL(finttotal, 0) + ISNULL(fintReturnTotal, 0) + ISNULL(fintInitTotal, 0)) from vipconsumer WITH(NOLOCK) where 1=1 ";
            sqlMin += " and fchrvipconsumerid='" + SqlEscape(fchrVIPConsumerID[0]) + "' end else begin ";
            sqlMin += "SELECT @fintTotals = SUM(ISNULL(fintPoint, 0)) ";
            sqlMin += "FROM vipPointRecord WITH(NOLOCK)";
            sqlMin += " WHERE fchrVIPConsumerID='" + SqlEscape(fchrVIPConsumerID[0]) + "' ";
            sqlMin += " GROUP BY fchrvipConsumerID end ";


            // For type "1", the points already stored under the first row's fchrID are taken off
            // the total before the incoming points are added. Example: total 100, stored record
            // 30, incoming row 50 gives 100 - 30 + 50 = 120.
            if (fintOpType[0] == "1")
            {
                sqlMin += "Declare @fintTotal_CurMinus decimal(28,6) ";
                sqlMin += "Set @fintTotal_CurMinus = 0 ";
                sqlMin += "SELECT @fintTotal_CurMinus = ISNULL(fintPoint, 0) FROM vipPointRecord WITH(NOLOCK) WHERE fchrID='" + SqlEscape(fchrID[0]) + "' ";
                sqlMin += "Set @fintTotals = ISNULL(@fintTotals, 0) - ISNULL(@fintTotal_CurMinus, 0) ";
            }
            // The final SELECT always yields one row, so the reader below finds a fintTotals value
            // even when no point source exists.
            sqlMin += "SELECT @fintTotals AS fintTotals ";

            // The result is kept in the class member dsStoredCard, not a local, so it remains set
            // after this call returns.
            dsStoredCard = DatabaseUtility.ExecuteDataSet(sqlMin);
            if (dsStoredCard != null)
            {
                decimal fintTotals = new decimal(0);
                if (dsStoredCard.Tables[0].Rows.Count > 0)
                {
                    fintTotals = Convert.ToDecimal(dsStoredCard.Tables[0].Rows[0]["fintTotals"]);
                }
                // Adds every row's points, not just the first, to the database total to get the
                // projected balance.
                for (int j = 0; j < rownum; j++)
                {
                    // An empty string counts as 0. A null entry, from an absent field, also gives
                    // 0 through Convert.ToDecimal. Non-numeric text throws and is reported through
                    // the catch.
                    if (fintPoint[j] == "")
                    {
                        fintPoint[j] = "0";
                    }
                    fintTotals += Convert.ToDecimal(fintPoint[j]);
                }

                // A negative projected balance rejects the whole request before any row is
                // written. Example: stored total 80 with rows of -50 and -40 gives -10, so nothing
                // is saved. When dsStoredCard is null, this check is skipped.
                if (fintTotals < 0)
                {
                    strMessage = getms.GetLangeMessage(this.languageType, "RES_STR_MESSAGE_VIPOPERT_CODEMIN");
                    if (string.IsNullOrEmpty(strMessage))
                    {
                        strMessage = "最新积分余额将小于0，禁止单据保存！";
                    }
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
            }
            // Each row is written by its own procedure call. If a later call throws, rows already
            // sent are not rolled back here, and the catch still returns an error.
            for (int iListNum = 0; iListNum < rownum; iListNum++)
            {
                // A null code becomes an empty string, so the procedure gets a value rather than a
                // null parameter.
                if (string.IsNullOrEmpty(fchrCode[iListNum]))
                {
                    fchrCode[iListNum] = "";
                }
                // Missing points are sent as "0"; the Decimal-typed parameter converts the string
                // when the command runs.
                if (string.IsNullOrEmpty(fintPoint[iListNum]))
                {
                    fintPoint[iListNum] = "0";
                }

                // Values are assigned by index below, so this array's order must match those
                // assignments; the procedure binds them by parameter name.
                SqlParameter[] parmList = new SqlParameter[]{
                      new SqlParameter("@fchrVIPConsumerID",SqlDbType.VarChar),
                 new SqlParameter("@fnarVIPCardCode",SqlDbType.VarChar),
                     new SqlParameter("@fchrStoreDefineID",SqlDbType.VarChar),
                    new SqlParameter("@fchrStoreName",SqlDbType.VarChar),
                    new SqlParameter("@fchrID",SqlDbType.VarChar),
                       new SqlParameter("@fchrMainID",SqlDbType.VarChar),
                          new SqlParameter("@fchrDesc",SqlDbType.VarChar),
                                 new SqlParameter("@fchrCode",SqlDbType.VarChar),
                                      new SqlParameter("@fintPoint",SqlDbType.Decimal),
                          new SqlParameter("@fintOpType",SqlDbType.Int),
                                 new SqlParameter("@fdtmLastConsumeTime",SqlDbType.VarChar),
                                 new SqlParameter("@fchrVIPCardClassID",SqlDbType.VarChar),
                                 new SqlParameter("@fchrUEConnectType",SqlDbType.VarChar),
                         };
                // Fields absent from a row are passed with a null Value.
                parmList[0].Value = fchrVIPConsumerID[iListNum];
                parmList[1].Value = fnarVIPCardCode[iListNum];
                parmList[2].Value = fchrStoreDefineID[iListNum];
                parmList[3].Value = fchrStoreName[iListNum];
                parmList[4].Value = fchrID[iListNum];
                parmList[5].Value = fchrMainID[iListNum];
                parmList[6].Value = fchrDesc[iListNum];
                parmList[7].Value = fchrCode[iListNum];
                parmList[8].Value = fintPoint[iListNum];
                parmList[9].Value = fintOpType[iListNum];
                parmList[10].Value = fdtmLastConsumeTime[iListNum];
                parmList[11].Value = fchrVIPCardClassID[iListNum];
                parmList[12].Value = UEConnectType;
                DataSet ds = null;
                // The returned DataSet is used only for the online forward that follows.
                ds = DatabaseUtility.RunProcRDset("dt_RM_UpdateVIPConsumerPoint2", parmList);
                // In mode "2", setUEVipRecord runs through the delegate's BeginInvoke with no
                // callback. This method does not wait for it, so its outcome never changes the
                // reply.
                if (UEConnectType == "2")
                {
                    VIPPointDelegate vipPointDelegate = new VIPPointDelegate(setUEVipRecord);
                    vipPointDelegate.BeginInvoke(fchrStoreDefineID[iListNum], ds, null, null);

                }
            }
            // An empty string signals success to the caller.
            return "";
        }
        catch (Exception objE)
        {
            // Any exception, including conversion and database errors, is logged and its message
            // returned in the same Base64 error envelope.
            Logger.WriteLine(objE.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(objE.Message)) + "</Error></WebSeriveResult>";
        }
    }

    //兑付会员积分变动记录
    private string UpdateVipPointInfo3(string UEConnectType, string queryDecryptXml)
    {
        // Same row layout as UpdateVipPointInfo2 without main ID, description and operation type,
        // plus a flotPointPayMoney value per row.
        string[] fchrVIPConsumerID = null;
        string[] fnarVIPCardCode = null;
        string[] fchrStoreDefineID = null;
        string[] fchrStoreName = null;
        string[] fchrID = null;
        string[] fchrCode = null;
        string[] fintPoint = null;
        string[] fdtmLastConsumeTime = null;
        string[] fchrVIPCardClassID = null;
        string[] flotPointPayMoney = null;

        XmlDocument xDoc = new XmlDocument();
        xDoc.XmlResolver = null;
        xDoc.LoadXml(queryDecryptXml);
        XmlNodeList xNodeList = xDoc.GetElementsByTagName("Filter");
        int rownum = xNodeList.Count;
        fchrVIPConsumerID = new string[rownum];
        fnarVIPCardCode = new string[rownum];
        fchrStoreDefineID = new string[rownum];
        fchrStoreName = new string[rownum];
        fchrID = new string[rownum];
        fchrCode = new string[rownum];
        fintPoint = new string[rownum];
        flotPointPayMoney = new string[rownum];
        fdtmLastConsumeTime = new string[rownum];
        fchrVIPCardClassID = new string[rownum];

        int i = 0;
        string strMessage = "";
        foreach (System.Xml.XmlNode xNode in xNodeList)
        {
            XmlNode node = xNode.SelectSingleNode("MyFilter[@Field='fchrVIPConsumerID']");
            if (node != null)
            {
                fchrVIPConsumerID[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fnarVIPCardCode']");
            if (node != null)
            {
                fnarVIPCardCode[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fchrStoreDefineID']");
            if (node != null)
            {
                fchrStoreDefineID[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fchrStoreName']");
            if (node != null)
            {
                fchrStoreName[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fchrID']");
            if (node != null)
            {
                fchrID[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fchrCode']");
            if (node != null)
            {
                fchrCode[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fintPoint']");
            if (node != null)
            {
                fintPoint[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='flotPointPayMoney']");
            if (node != null)
            {
                flotPointPayMoney[i] = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='fdtmLastConsumeTime']");
            if (node != null)
            {
                fdtmLastConsumeTime[i] = node.Attributes["Value"].Value;
            }

            node = xNode.SelectSingleNode("MyFilter[@Field='fchrVIPCardClassID']");
            if (node != null)
            {
                fchrVIPCardClassID[i] = node.Attributes["Value"].Value;
            }
            i++;
        }
        try
        {
            // Member, store and record IDs are all required regardless of type, checked on the
            // first row only.
            if (string.IsNullOrEmpty(fchrVIPConsumerID[0]))
            {
                strMessage = getms.GetLangeMessage(this.languageType, "RES_STR_MESSAGE_VIPOPERT_IDISNULL");
                if (string.IsNullOrEmpty(strMessage))
                {
                    strMessage = "会员id为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
            }

            if (string.IsNullOrEmpty(fchrStoreDefineID[0]))
            {
                strMessage = getms.GetLangeMessage(this.languageType, "RES_STR_MESSAGE_VIPOPERT_STORTISNULL");
                if (string.IsNullOrEmpty(strMessage))
                {
                    strMessage = "门店id为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
            }

            if (string.IsNullOrEmpty(fchrID[0]))
            {
                strMessage = getms.GetLangeMessage(this.languageType, "RES_STR_MESSAGE_VIPOPERT_RETAILISNULL");
                if (string.IsNullOrEmpty(strMessage))
                {
                    strMessage = "单据id为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
            }
            // This batch selects the total as a result row instead of a variable. When the member
            // has neither a vipConsumer row nor point records, no row returns and the total stays
            // 0. The SUM here has no ISNULL, so if every matching fintPoint is NULL the row holds
            // DBNull, which Convert.ToDecimal rejects and the catch reports.
            string sqlMin = "if exists (select 1 from vipConsumer WITH(NOLOCK) where fchrVIPConsumerID='" + SqlEscape(fchrVIPConsumerID[0]) + "') begin ";
            sqlMin += "select TOP 1 (ISNULL(flotInitialTotal, 0) + ISNULL(fintMinusTotal, 0) + ISNULL(fintPointPayTotal, 0) + ISNULL(finttotal, 0) + ISNULL(fintReturnTotal, 0) + ISNULL(fintInitTotal, 0)) AS fintTotals from vipconsumer WITH(NOLOCK) where 1=1 ";
            sqlMin += " and fchrvipconsumerid='" + SqlEscape(fchrVIPConsumerID[0]) + "' end else begin ";
            sqlMin += "SELECT SUM(fintPoint) as fintTotals ";
            sqlMin += "FROM vipPointRecord WITH(NOLOCK)";
            sqlMin += " WHERE fchrVIPConsumerID='" + SqlEscape(fchrVIPConsumerID[0]) + "'";
            sqlMin += " GROUP BY fchrvipConsumerID end ";

            dsStoredCard = DatabaseUtility.ExecuteDataSet(sqlMin);
            if (dsStoredCard != null)
            {
                decimal fintTotals = new decimal(0);
                if (dsStoredCard.Tables[0].Rows.Count > 0)
                {
                    fintTotals = Convert.ToDecimal(dsStoredCard.Tables[0].Rows[0]["fintTotals"]);
                }
                // Same projection as before: empty or null points count as 0 and every row is
                // added.
                for (int j = 0; j < rownum; j++)
                {
                    if (fintPoint[j] == "")
                    {
                        fintPoint[j] = "0";
                    }
                    fintTotals += Convert.ToDecimal(fintPoint[j]);
                }

                // A projected balance below zero stops the request before any procedure runs.
                if (fintTotals < 0)
                {
                    strMessage = getms.GetLangeMessage(this.languageType, "RES_STR_MESSAGE_VIPOPERT_CODEMIN");
                    if (string.IsNullOrEmpty(strMessage))
                    {
                        strMessage = "最新积分余额将小于0，禁止单据保存！";
                    }
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
            }
            for (int iListNum = 0; iListNum < rownum; iListNum++)
            {
                if (string.IsNullOrEmpty(fchrCode[iListNum]))
                {
                    fchrCode[iListNum] = "";
                }
                // Missing pay money is sent as "0" to the Decimal parameter.
                if (string.IsNullOrEmpty(flotPointPayMoney[iListNum]))
                {
                    flotPointPayMoney[iListNum] = "0";
                }

                if (string.IsNullOrEmpty(fintPoint[iListNum]))
                {
                    fintPoint[iListNum] = "0";
                }

                // Eleven parameters whose order must match the index assignments below.
                SqlParameter[] parmList = new SqlParameter[]{
                      new SqlParameter("@fchrVIPConsumerID",SqlDbType.VarChar),
                 new SqlParameter("@fnarVIPCardCode",SqlDbType.VarChar),
                     new SqlParameter("@fchrStoreDefineID",SqlDbType.VarChar),
                    new SqlParameter("@fchrStoreName",SqlDbType.VarChar),
                    new SqlParameter("@fchrID",SqlDbType.VarChar),
                                 new SqlParameter("@fchrCode",SqlDbType.VarChar),
                                      new SqlParameter("@fintPoint",SqlDbType.Decimal),

                                       new SqlParameter("@flotPointPayMoney",SqlDbType.Decimal),
                          
                                 new SqlParameter("@fdtmLastConsumeTime",SqlDbType.VarChar),
                                 new SqlParameter("@fchrVIPCardClassID",SqlDbType.VarChar),
                     new SqlParameter("@fchrUEConnectType",SqlDbType.VarChar),};

                parmList[0].Value = fchrVIPConsumerID[iListNum];
                parmList[1].Value = fnarVIPCardCode[iListNum];
                parmList[2].Value = fchrStoreDefineID[iListNum];
                parmList[3].Value = fchrStoreName[iListNum];
                parmList[4].Value = fchrID[iListNum];
                parmList[5].Value = fchrCode[iListNum];
                parmList[6].Value = fintPoint[iListNum];
                parmList[7].Value = flotPointPayMoney[iListNum];
                parmList[8].Value = fdtmLastConsumeTime[iListNum];
                parmList[9].Value = fchrVIPCardClassID[iListNum];
                parmList[10].Value = UEConnectType;
                DataSet ds = null;
                ds = DatabaseUtility.RunProcRDset("dt_RM_UpdateVIPConsumerPoint3", parmList);
                // In mode "2", the online update runs synchronously per row. A non-empty message
                // stops the loop and returns an error, after earlier rows have already been passed
                // to the procedure.
                if (UEConnectType == "2")
                {
                    strMessage = setUEVipRecord1(fchrStoreDefineID[iListNum], ds);
                    if (strMessage != "")
                    {
                        return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                    }

                }


            }
            return "";
        }
        catch (Exception objE)
        {
            Logger.WriteLine(objE.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(objE.Message)) + "</Error></WebSeriveResult>";
        }
    }

    //删除兑付单记录
    private string UpdateVipPointInfo4(string queryDecryptXml)
    {
        // Only fchrID is read from each Filter; no balance check applies to this operation.
        string[] fchrID = null;

        XmlDocument xDoc = new XmlDocument();
        xDoc.XmlResolver = null;
        xDoc.LoadXml(queryDecryptXml);
        XmlNodeList xNodeList = xDoc.GetElementsByTagName("Filter");
        int rownum = xNodeList.Count;

        fchrID = new string[rownum];

        int i = 0;
        string strMessage = "";
        foreach (System.Xml.XmlNode xNode in xNodeList)
        {

            XmlNode node = xNode.SelectSingleNode("MyFilter[@Field='fchrID']");
            if (node != null)
            {
                fchrID[i] = node.Attributes["Value"].Value;
            }
            i++;
        }

        try
        {
            // Only the first ID must be present; later rows without fchrID are passed with a null
            // Value.
            if (string.IsNullOrEmpty(fchrID[0]))
            {
                strMessage = getms.GetLangeMessage(this.languageType, "RES_STR_MESSAGE_VIPOPERT_RETAILISNULL");
                if (string.IsNullOrEmpty(strMessage))
                {
                    strMessage = "单据id为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
            }

            // One procedure call per row; RunProc's result is not read, so only an exception marks
            // failure.
            for (int iListNum = 0; iListNum < rownum; iListNum++)
            {
                SqlParameter[] parmList = new SqlParameter[]{

                    new SqlParameter("@fchrID",SqlDbType.VarChar)
                         };
                parmList[0].Value = fchrID[iListNum];

                DatabaseUtility.RunProc("dt_RM_UpdateVIPConsumerPoint4", parmList);

            }
            return "";
        }
        catch (Exception objE)
        {
            Logger.WriteLine(objE.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(objE.Message)) + "</Error></WebSeriveResult>";
        }
    }
    #endregion

    #region 在线特殊处理短信验证
    /// <summary>
    /// Checks the account setting that enables mobile verification for the given Usetype. In mode
    /// "2" it then asks the online service to send the code to the phone and logs the exchange.
    /// </summary>
    private string PostUEMobileMessage(string UEConnectType, string queryDecryptXml)
    {
        string returnStr = "";
        XmlDocument xDoc = new XmlDocument();
        xDoc.XmlResolver = null;
        xDoc.LoadXml(queryDecryptXml);


        string code = "";
        string Cmobilephone = "";
        string AccountID = "";
        string StoreID = "";
        string strContent = "";
        string Usetype = "";
        string strMessage = "";
        XmlNodeList xNodeList = xDoc.GetElementsByTagName("Filter");
        // Every Filter writes into the same variables, so a later Filter overrides earlier values
        // and absent fields keep the value already read.
        foreach (System.Xml.XmlNode xNode in xNodeList)
        {

            XmlNode node = xNode.SelectSingleNode("MyFilter[@Field='Cmobilephone']");
            if (node != null)
            {
                Cmobilephone = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='AccountID']");
            if (node != null)
            {
                AccountID = node.Attributes["Value"].Value;
            }

            node = xNode.SelectSingleNode("MyFilter[@Field='Code']");
            if (node != null)
            {
                code = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='Usetype']");
            if (node != null)
            {
                Usetype = node.Attributes["Value"].Value;
            }

            node = xNode.SelectSingleNode("MyFilter[@Field='fchrStoreDefineID']");
            if (node != null)
            {
                StoreID = node.Attributes["Value"].Value;
            }



        }
        {

            string sqlmes = "";
            string strParamterCode = "";
            string strCheckMessage = "";
            // Usetype picks the setting row that gates sending. Types "4" and "5" read the same
            // parameter code and differ only in the message. Any other Usetype leaves the code
            // empty and skips the lookup.
            if (Usetype == "1")//会员发送短信参数检查
            {
                strParamterCode = "VIPMoblieSendCheck";

                strCheckMessage = "管理端新增会员需短信验证参数为否，请联系管理员！";
            }
            else if (Usetype == "2")
            {
                strParamterCode = "SCardDispMoblieSendCheck";
                strCheckMessage = "管理端储值卡充入在线账户需短信验证参数为否，请联系管理员！";
            }
            else if (Usetype == "3")
            {
                strParamterCode = "SCardChangeMoblieSendCheck";
                strCheckMessage = "管理端储值卡换卡需短信验证参数为否，请联系管理员！";
            }
            else if (Usetype == "4")
            {
                strParamterCode = "SCardUseMoblieSendCheck";

                strCheckMessage = "管理端储值卡停用启用需短信验证参数为否，请联系管理员！";
            }
            else if (Usetype == "5")
            {
                strParamterCode = "SCardUseMoblieSendCheck";

                strCheckMessage = "短信验证参数为否，请联系管理员！";
            }

            // Defaults to "1", so an unlisted Usetype passes. When a code is set, only a stored
            // value of exactly "1" allows sending; any other result returns the check message.
            string VIPMoblieSendCheck = "1";
            if (strParamterCode != "")
            {
                // The account ID goes through SqlEscape; the parameter code comes from the fixed
                // list above.
                sqlmes = "select fchrValue from setting where fchrParamterCode='" + strParamterCode + "' and fchrAccountID='" + SqlEscape(AccountID) + "'";

                VIPMoblieSendCheck = DatabaseUtility.ExecuteScalar(sqlmes);
            }
            if (VIPMoblieSendCheck != "1")
            {
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strCheckMessage)) + "</Error></WebSeriveResult>";
            }

            // Outside mode "2" nothing is sent, and an empty string is returned once the setting
            // check passes.
            if (UEConnectType == "2")
            {
                // GetUEAuth reports failure through strMessage; the token and secret are used only
                // after it comes back empty.
                TaldaVelTokInfo ueconnnect = StoredCardHandlerUE.GetUEAuth("", "", StoreID, ref strMessage);
                if (!string.IsNullOrEmpty(strMessage))
                {
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
                var UEUtility = new O2OU8Handler();

                // The JSON body is built by string concatenation with the phone and code as its
                // two fields.
                string contentNew = @"{""phone"":""" + Cmobilephone + @""",""code"":""" + code + @"""}";
                strContent = contentNew;
                // The traced copy masks the code with asterisks, so the trace log never carries
                // it.
                string traceContent = @"{""phone"":""" + Cmobilephone + @""",""code"":""******""}";
                Tracer.WriteLine("易联在线字符串：" + traceContent);
                string returnlXml = UEUtility.GetResultFromBackByUE(UEConnectType, TaldaVelInterFaceName.ylsendvalidcodebyls, strContent, ueconnnect.Fchraccesstoken, ueconnnect.FchrSecret, ref strMessage);
                Tracer.WriteLine("易联在线返回字符串：" + returnlXml);
                if (strMessage != "")
                {
                    // A service failure is returned as the plain message, not inside the Base64
                    // error envelope.
                    return strMessage;
                }
                // A log row is written only after a send that reported no message.
                SendMessageLog(AccountID, StoreID, Cmobilephone, strContent, returnlXml);
            }

            returnStr = "";
            return returnStr;
        }
    }
    #endregion

    #region P038 短信发送日志
    /// <summary>
    /// Inserts one row with a fresh NEWID into dbo.MobileMessagelog, with every value quoted
    /// through SqlEscape.
    /// </summary>
    private void SendMessageLog(string AccountID, string storeID, string Cmobilephone, string strContent, string returnlXml)
    {
        try
        {
            string sql = @"  insert Into dbo.MobileMessagelog (fchrid,fchrStoredefineID,fchrAccountID,phone,fchrbeforContent,fchrBackContent)";

            sql += "select  NEWID(),'" + SqlEscape(storeID) + "','" + SqlEscape(AccountID) + "','" + SqlEscape(Cmobilephone) + "','" + SqlEscape(strContent) + "','" + SqlEscape(returnlXml) + "'";
            // The insert is wrapped in a sysobjects check, so it runs only when the table exists
            // as a user table; otherwise the batch does nothing.
            sql = " if  exists(SELECT * FROM sysobjects WHERE id = OBJECT_ID(N'[dbo].[MobileMessagelog]') AND type in (N'U'))  begin " + sql + @"
                    end  
                    ";
            DatabaseUtility.ExecuteScalar(sql);
        }
        catch (Exception ex)
        {
            // Errors are logged and swallowed, so logging never changes the caller's reply.
            Logger.WriteLine(ex.Message);
        }
    }
    #endregion

    #region 在线特殊处理 ,比如订单状态修改///请求及响应流程：调用服务端服务器接口--》发给客户端手机--》客户端执行好操作后再 发给服务端接口--》经过调用服务端服务器接口--》发送给客户最终手机
    /// <summary>
    /// Forwards a caller-supplied JSON body to the online service method named by uemethod, using
    /// the store's access token and secret. It returns the service's reply as is.
    /// </summary>
    private string PostUEServer(string UEConnectType, string queryDecryptXml)
    {
        string returnStr = "";
        XmlDocument xDoc = new XmlDocument();
        xDoc.XmlResolver = null;
        xDoc.LoadXml(queryDecryptXml);

        string AccountID = "";
        string uemethod = "";
        string contentNew = "";
        string StoreID = "";
        XmlNodeList xNodeList = xDoc.GetElementsByTagName("Filter");
        foreach (System.Xml.XmlNode xNode in xNodeList)
        {

            XmlNode node = xNode.SelectSingleNode("MyFilter[@Field='AccountID']");
            if (node != null)
            {
                AccountID = node.Attributes["Value"].Value;
            }

            // fchrStoreDefineID takes precedence; StoreID is read only when that field is absent
            // from the Filter.
            node = xNode.SelectSingleNode("MyFilter[@Field='fchrStoreDefineID']");
            if (node != null)
            {
                StoreID = node.Attributes["Value"].Value;
            }
            else
            {
                node = xNode.SelectSingleNode("MyFilter[@Field='StoreID']");
                if (node != null)
                {
                    StoreID = node.Attributes["Value"].Value;
                }
            }



            node = xNode.SelectSingleNode("MyFilter[@Field='uemethod']");
            if (node != null)
            {
                uemethod = node.Attributes["Value"].Value;
            }
            node = xNode.SelectSingleNode("MyFilter[@Field='contentnew']");
            if (node != null)
            {
                // contentnew is read from the element's text, not a Value attribute, so a JSON
                // body can travel as the node's content.
                contentNew = node.InnerText;
            }



        }
        {
            // Only mode "2" is handled; any other connect type returns an error without contacting
            // the service.
            if (UEConnectType == "2")
            {

                var UEUtility = new O2OU8Handler();
                string strMessage = "";
                var ueconnnect = StoredCardHandlerUE.GetUEAuth("", "", StoreID, ref strMessage);
                if (!string.IsNullOrEmpty(strMessage))
                {
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }


                // getUEmethod converts the caller's method name, and its result is what the
                // service call receives.
                uemethod = getUEmethod(uemethod);


                Tracer.WriteLine("易联在线字符串：" + contentNew);
                // Empty content is rejected before any request is made.
                if (contentNew != "")
                {
                    returnStr = UEUtility.GetResultFromBackByUE(UEConnectType, uemethod, contentNew, ueconnnect.Fchraccesstoken, ueconnnect.FchrSecret, ref strMessage);
                    Tracer.WriteLine("易联在线返回字符串：" + returnStr);
                    // A service failure returns the plain message; success returns the raw reply
                    // text below, neither wrapped in the error envelope.
                    if (strMessage != "")
                    {
                        return strMessage;
                    }

                }
                else
                {
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes("查询串为空！")) + "</Error></WebSeriveResult>";
                }

            }
            else
            {
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes("请在管理端启动易联并进行授权！")) + "</Error></WebSeriveResult>";
            }

            return returnStr;
        }
    }

 
    #endregion
}
