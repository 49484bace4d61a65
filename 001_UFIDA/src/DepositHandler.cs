/*
 * Answers deposit-related requests from a web service. GetResult reads a method number from the
 * request XML, writes the request to the trace log and passes it to one query or save method, and
 * each of these returns an XML string. The query methods take their inputs from MyFilter elements
 * through GetQueryFieldValue or GetQueryFieldValues. They then either build an exec statement as
 * text, with list values quoted by FormatParam, or bind SqlParameters to a stored procedure, and
 * they encode the returned DataSet with NetworkUtility.EncodeDataSet. The two save methods pass
 * the whole document to a ClsDeposit component and then read back the saved bill's detail.
 * Failures come back as a WebSeriveResult element whose Error child usually holds the message as
 * Base64 of its UTF-8 bytes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Web;
using U8RM_LanguageLib;
using UFIDA.Retail.Utility;
/// <summary>
/// Each instance keeps state. GetResult writes languageType and the methods it dispatches to read
/// it, so a request's language applies only when the request enters through GetResult.
/// </summary>
public class DepositHandler:WebServiceHandlerBase
{
    /// <summary>
    /// Looks up localized message text by language and resource key. Every caller falls back to a
    /// built-in Chinese message when the lookup returns null or an empty string.
    /// </summary>
    U8RM_LanguageLib.GetMessage getms = new U8RM_LanguageLib.GetMessage();
    //当前的语言
    string languageType = "zh-CN";
    public DepositHandler()
    {
    }
    /// <summary>
    /// Works out the method number and then dispatches. A document whose text starts with &lt;Root
    /// supplies the number in the MethodID attribute of its root element. Otherwise, or when that
    /// attribute is missing or empty, the number comes from the fintType MyFilter. The numbers 0 to
    /// 10 are compared as exact strings, so values such as 01 or " 1" fall to the last branch.
    /// </summary>
    public override string GetResult(string queryXml)
    {
        string method="";
        string result = "";
        string queryDecryptXml = queryXml;
        //获取方法号，
        if (queryDecryptXml.StartsWith("<Root"))   //新类型的 数据交换 XML
        {
            System.Xml.XmlDocument root = new System.Xml.XmlDocument();
            // Parsing happens outside the try block, so malformed XML here makes GetResult itself
            // throw instead of returning an error element.
            root.LoadXml(queryDecryptXml);
            System.Xml.XmlAttribute xa = root.DocumentElement.Attributes["MethodID"];
            if (xa != null)
            {
                method = xa.Value;
            }
            root = null;
        }
        // Language is read only on this path, so requests routed by MethodID keep whatever
        // languageType the instance already holds.
        if (string.IsNullOrEmpty(method))
        {
            // GetQueryFieldValue parses the document again and is also outside the try, so a
            // MyFilter without a Field attribute escapes as an exception.
            method = GetQueryFieldValue(queryDecryptXml, "fintType");
            languageType = GetQueryFieldValue(queryDecryptXml, "Language");
        }

        // Branches 0 and 1 return directly and the others fall through to the final return. Both
        // routes hand back the called method's string unchanged.
        try
        {
            if (method == "0")  //查询会员寄存商品寄存信息
            {
                Tracer.WriteLine("寄存单位信息和换算率查询字符串：" + queryDecryptXml);
                result = GetItemDepositInfo(queryDecryptXml);
                return result;
            }
            else if (method == "1")  //查询会员寄存商品明细
            {
                Tracer.WriteLine("寄存商品明细查询字符串：" + queryDecryptXml);
                result = GetItemDepositDetail(queryDecryptXml);
                return result;
            }
            else if (method == "2")  //查询会员寄存商品余量
            {
                Tracer.WriteLine("寄存商品余量查询字符串：" + queryDecryptXml);
                result = GetItemDepositStocks(queryDecryptXml);
            }
            else if (method == "3")  //查询会员寄存商品余量
            {
                Tracer.WriteLine("会员寄存商品的余量信息查询字符串：" + queryDecryptXml);
                result = GetVIPCustDepositStocks(queryDecryptXml);
            }
            else if (method == "4")  //查询寄存商品收货单信息
            {
                Tracer.WriteLine("寄存商品收(提)货单信息查询字符串：" + queryDecryptXml);
                result = GetDepositVouch(queryDecryptXml);
            }
            else if (method == "5")  //查询寄存商品收货单明细
            {
                Tracer.WriteLine("寄存商品收(提)货单明细查询字符串：" + queryDecryptXml);
                result = GetDepositVouchDetail(queryDecryptXml);
            }
            else if (method == "6")  //查询寄存商品调增(减)单
            {
                Tracer.WriteLine("寄存商品调增(减)单查询字符串：" + queryDecryptXml);
                result = GetDepositAdjust(queryDecryptXml);
            }
            else if (method == "7")  //查询寄存商品调增(减)单明细
            {
                Tracer.WriteLine("寄存商品调增(减)单明细查询字符串：" + queryDecryptXml);
                result = GetDepositAdjustDetail(queryDecryptXml);
            }
            else if (method == "8")  //保存寄存商品收(提)货单
            {
                Tracer.WriteLine("寄存商品收(提)货单保存字符串：" + queryDecryptXml);
                result = SaveDepositVouch(queryDecryptXml);
            }
            else if (method == "9")  //保存寄存商品调增(减)单
            {
                Tracer.WriteLine("寄存商品调增(减)单保存字符串：" + queryDecryptXml);
                result = SaveDepositAdjust(queryDecryptXml);
            }
            else if (method == "10")  //获取服务器时间
            {
                Tracer.WriteLine("取服务器时间字符串：" + queryDecryptXml);
                result = GetSysTime(queryDecryptXml);
            }
            else
            {
                // Unknown method numbers, including an empty one, yield an empty string rather
                // than an error element.
                return "";
            }
        }
        catch (Exception ex)
        {
            // Only exceptions that the called method does not catch itself reach this handler.
            // Examples are bad XML in the save methods or a failing component call.
            Logger.WriteLine(ex.Message);
            // Encoding the message as Base64 of its UTF-8 bytes keeps characters such as < or & in
            // it from changing the XML structure.
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
        return result;
    }
    /// <summary>
    /// 查询寄存单位信息
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    public string GetItemDepositInfo(string queryDecryptXml)
    {
        // Reads the VIP, account and item filters. The item filter may repeat, and
        // GetQueryFieldValues joins every non-empty occurrence into one quoted list.
        string result, itemID;
        string vipCode = GetQueryFieldValue(queryDecryptXml, "fchrVipConsumerID");
        string accountID = GetQueryFieldValue(queryDecryptXml, "fchrAccountID");
        // An item filter with no non-empty values becomes an empty string, so the procedure then
        // receives @fchrItemID=''.
        itemID = GetQueryFieldValues(queryDecryptXml, "fchrItemID");

        // accountID and vipCode get their quotes doubled here, while itemID was already escaped by
        // GetQueryFieldValues. For example, items A1 and B2 give @fchrItemID='(''A1'',''B2'')',
        // which the server reads as the value ('A1','B2').
        string strSQL = string.Format("exec dt_RM_GetItemDepositInfo @fchrAccountID='{0}',@fchrVipConsumerID='{1}',@fchrItemID='{2}'", accountID.Replace("'", "''"), vipCode.Replace("'", "''"), itemID);

        try
        {
            DataSet ds = DatabaseUtility.ExecuteDataSet(strSQL);
            // A null DataSet from ExecuteDataSet is reported with the localized empty-result
            // message.
            if (ds != null)
            {
                result = NetworkUtility.EncodeDataSet(ds);
            }
            else
            {
                string message = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDRETURNNULL");
                if (string.IsNullOrEmpty(message))
                {
                    message = "查询失败：返回记录集为空！";
                }
                result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(message)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            result = "<WebSeriveResult><Error>" + ex.Message + "</Error></WebSeriveResult>";
            return result;
        }

        return result;
    }
    /// <summary>
    /// 格式化参数
    /// </summary>
    /// <param name="param">要格式化的参数</param>
    /// <returns></returns>
    public string FormatParam(string param)
    {
        // Turns a list value into a parenthesised, doubly quoted list that can sit inside an exec
        // string literal. It accepts either a plain comma list such as A01,B02 or a list already
        // written in SQL form such as ('A01','B''C'). Whether the input contains a quote or a
        // closing parenthesis decides which form is assumed.
        string strParam = param;
        // For empty or whitespace-only input, this escaped copy is what gets returned, because the
        // list building below is skipped.
        strParam = strParam.Replace("'", "''");

        if (strParam != null && strParam.Trim() != "")
        {
            // formatted is tested on the original param, not on the escaped copy, so the quotes
            // added by the Replace above never affect the choice.
            bool formatted = param.IndexOf("'") >= 0 || param.IndexOf(")") >= 0; //已处理过了
            // Only a formatted list is trimmed. A plain list keeps its spacing, so A01, B02 yields
            // the item " B02" with a leading space.
            string list = formatted ? param.Trim() : param;
            // The outer parentheses are stripped only when both are present, so ('A01','B02')
            // becomes 'A01','B02' before splitting.
            if (formatted && list.StartsWith("(") && list.EndsWith(")"))
            {
                list = list.Substring(1, list.Length - 2);
            }
            // Formatted lists are split with attention to quotes, and whitespace outside quotes is
            // dropped. Plain lists contain no quotes, so they are simply split at every comma.
            List<string> items = SplitListItems(list, formatted);
            StringBuilder sb = new StringBuilder("(");
            for (int i = 0; i < items.Count; i++)
            {
                if (i > 0)
                {
                    sb.Append(",");
                }
                // Each item is wrapped in two quotes and its own quotes become four, because the
                // result sits inside a literal. Trace: ('A01','B''C') splits into A01 and B'C and
                // builds (''A01'',''B''''C''), which the server reads as ('A01','B''C').
                sb.Append("''").Append(items[i].Replace("'", "''''")).Append("''");
            }
            sb.Append(")");
            strParam = sb.ToString();
        }
        return strParam;
    }

    /// <summary>
    /// Splits on commas that are outside single quotes. A quote outside a quoted run opens one, and
    /// the next lone quote closes it. Inside a run, two quotes in a row become one literal quote,
    /// and no other quote characters are copied into items. The last item is always added, so an
    /// empty string gives one empty item and a trailing comma gives a trailing empty item.
    /// </summary>
    private static List<string> SplitListItems(string list, bool skipSpaces)
    {
        List<string> items = new List<string>();
        StringBuilder item = new StringBuilder();
        bool quoted = false;
        for (int i = 0; i < list.Length; i++)
        {
            char c = list[i];
            if (c == '\'')
            {
                // Checking i + 1 first keeps the lookahead inside the string, so a quote at the
                // very end simply closes the run.
                if (quoted && i + 1 < list.Length && list[i + 1] == '\'')
                {
                    item.Append('\'');
                    // Skips the second quote of the pair so that it is not read as closing the
                    // run.
                    i++;
                }
                else
                {
                    quoted = !quoted;
                }
            }
            else if (c == ',' && !quoted)
            {
                items.Add(item.ToString());
                item.Length = 0;
            }
            else if (!(skipSpaces && !quoted && char.IsWhiteSpace(c)))
            {
                // With skipSpaces set, whitespace outside quotes never reaches this line, so 'A',
                // 'B' gives the items A and B. Whitespace inside quotes is kept.
                item.Append(c);
            }
        }
        items.Add(item.ToString());
        return items;
    }
    /// <summary>
    /// 查看明细
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    public string GetItemDepositDetail(string queryDecryptXml)
    {
        // Gathers the date range, VIP, store, item, item type, retail type and showVIP filters and
        // runs dt_RM_GetDepositVouch as a text command. Missing filters come back from
        // GetQueryFieldValue as empty strings and are passed on as empty strings.
        string result, storeID, itemID, itemType, retailType;
        string startTime = GetQueryFieldValue(queryDecryptXml, "BeginDate");
        string endTime = GetQueryFieldValue(queryDecryptXml, "EndDate");
        string vipCode = GetQueryFieldValue(queryDecryptXml, "fchrVipConsumerID");
        storeID = GetQueryFieldValue(queryDecryptXml, "fchrStoreID");
        itemID = GetQueryFieldValue(queryDecryptXml, "fchrItemID");
        itemType = GetQueryFieldValue(queryDecryptXml, "fchrItemType");
        retailType = GetQueryFieldValue(queryDecryptXml, "ftinRetailType");
        string showVIP = GetQueryFieldValue(queryDecryptXml, "showVIP");
        // The store filter is treated as exactly one value, never split on commas, and it is
        // always wrapped. An empty store gives (''''), which the server reads as one empty quoted
        // item rather than as an empty string.
        storeID = "(''" + storeID.Replace("'", "''''") + "'')";
        // FormatParam returns an empty or whitespace-only value unchanged, so absent filters stay
        // empty rather than becoming an empty list.
        itemID = FormatParam(itemID);
        vipCode = FormatParam(vipCode);
        itemType = FormatParam(itemType);
        retailType = FormatParam(retailType);
        // The dates and showVIP are single values and only need their quotes doubled once. The
        // list arguments were already escaped for the nested quoting.
        string strSQL = string.Format("exec dt_RM_GetDepositVouch @fchrStoreDefineID='{0}',@fchrVipConsumerID='{1}',@fchrItemID='{2}',@fdtmStartDate='{3}',@fdtmEndDate='{4}',@fchrItemType='{5}',@ftinType='{6}',@showVIP='{7}'", storeID, vipCode, itemID, startTime.Replace("'", "''"), endTime.Replace("'", "''"),itemType,retailType,showVIP.Replace("'", "''"));
        try
        {
            DataSet ds = DatabaseUtility.ExecuteDataSet(strSQL);
            if (ds != null)
            {
                result = NetworkUtility.EncodeDataSet(ds);
            }
            else
            {
                // A null DataSet is reported with Empty='1' and an empty Error element, unlike the
                // detail and save methods, which return a localized error message.
                result = "<WebSeriveResult Empty='1'><Error></Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return result;
        }

        return result;
    }
    /// <summary>
    /// 查询寄存单余量
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    public string GetItemDepositStocks(string queryDecryptXml)
    {
        // Follows the same text-command pattern as GetItemDepositDetail, for
        // dt_RM_GetDepositStock. The store is wrapped as one value, the item, VIP and item-type
        // filters are formatted as lists, and the remaining single values have their quotes
        // doubled.
        string result, itemID, storeID;
        string vipCode = GetQueryFieldValue(queryDecryptXml, "fchrVipConsumerID");
        storeID = GetQueryFieldValue(queryDecryptXml, "fchrStoreID");
        itemID = GetQueryFieldValue(queryDecryptXml, "fchrItemID");
        string itemType = GetQueryFieldValue(queryDecryptXml, "fchrItemType");
        string showInvalid = GetQueryFieldValue(queryDecryptXml, "fbitInvalid");
        string InvalidDate = GetQueryFieldValue(queryDecryptXml, "InvalidDate");

        storeID = "(''" + storeID.Replace("'", "''''") + "'')";
        string showVIP = GetQueryFieldValue(queryDecryptXml, "showVIP");
        itemID = FormatParam(itemID);
        vipCode = FormatParam(vipCode);
        itemType = FormatParam(itemType);
        

        // The fbitInvalid filter is passed as @ftinType and InvalidDate as @fdtmStopDate. The
        // order of the format arguments must match the placeholders {0} to {6}.
        string strSQL = string.Format("exec dt_RM_GetDepositStock @fchrStoreDefineID='{0}',@fchrVipConsumerID='{1}',@fchrItemID='{2}',@fchrItemType='{3}',@fdtmStopDate='{4}',@ftinType='{5}',@showVIP='{6}'", storeID, vipCode, itemID, itemType,InvalidDate.Replace("'", "''"),showInvalid.Replace("'", "''"),showVIP.Replace("'", "''"));
        try
        {
            DataSet ds = DatabaseUtility.ExecuteDataSet(strSQL);
            if (ds != null)
            {
                result = NetworkUtility.EncodeDataSet(ds);
            }
            else
            {
                result = "<WebSeriveResult Empty='1'><Error></Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return result;
        }

        return result;
    }

    /// <summary>
    /// 查询单品项会员寄存信息--不带明细
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    public string GetVIPCustDepositStocks(string queryDecryptXml)
    {
        // Unlike the text-command methods, this one binds its values as SqlParameters and calls
        // dt_RM_GetDepositStockByStore through RunProcRDset. It gets back a page of rows plus page
        // and record totals.
        string result, storeID, itemID,type;
        string vipCode = GetQueryFieldValue(queryDecryptXml, "fchrVipConsumerID");
        storeID = GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
        itemID = GetQueryFieldValue(queryDecryptXml, "fchrItemID");
        type = GetQueryFieldValue(queryDecryptXml, "ftinRetailType");
        // The quotes are doubled even though the value is bound as a parameter, so an item ID O'K
        // reaches the procedure as O''K.
        itemID = itemID.Replace("'", "''");
        string pageSize = GetQueryFieldValue(queryDecryptXml, "PageSize");
        string pageIndex = GetQueryFieldValue(queryDecryptXml, "PageIndex");
        // An empty store ID is rejected before any database call, with a fixed Chinese message
        // that is not localized.
        if (storeID == null || storeID == "")
        {
            string message = "门店ID不能为空！";
            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(message)) + "</Error></WebSeriveResult>";
            return result;
        }
        try
        { 
            // Both totals are output parameters of type float, and their values can only be read
            // after the procedure has run.
            System.Data.SqlClient.SqlParameter outputTotalPage = new System.Data.SqlClient.SqlParameter("@PageCount", System.Data.SqlDbType.Float);
            outputTotalPage.Direction = System.Data.ParameterDirection.Output;
            System.Data.SqlClient.SqlParameter outputTotalRecord = new System.Data.SqlClient.SqlParameter("@TotalRecord", System.Data.SqlDbType.Float);
            outputTotalRecord.Direction = System.Data.ParameterDirection.Output;
            // The index-based assignments below rely on the order of this array.
            System.Data.SqlClient.SqlParameter[] parms = {
				new System.Data.SqlClient.SqlParameter("@fchrStoreDefineID", System.Data.SqlDbType.NVarChar),
				new System.Data.SqlClient.SqlParameter("@fchrVipConsumerID", System.Data.SqlDbType.NVarChar),
				new System.Data.SqlClient.SqlParameter("@fchrItemID", System.Data.SqlDbType.NVarChar),
                new System.Data.SqlClient.SqlParameter("@ftinRetailType", System.Data.SqlDbType.NVarChar),
                new System.Data.SqlClient.SqlParameter("@PageSize", System.Data.SqlDbType.Float),
				new System.Data.SqlClient.SqlParameter("@PageIndex", System.Data.SqlDbType.Float),
                outputTotalPage,outputTotalRecord
            };
            parms[0].Value = storeID;
            parms[1].Value = vipCode;
            parms[2].Value = itemID;
            parms[3].Value = type;
            parms[4].Value = Convert.ToDouble(pageSize);
            parms[5].Value = Convert.ToDouble(pageIndex);
            DataSet ds = DatabaseUtility.RunProcRDset("dt_RM_GetDepositStockByStore", parms);
            // The two totals are attached to the DataSet's ExtendedProperties as TotalPage and
            // TotalRecord before encoding.
            ds.ExtendedProperties.Add("TotalPage", outputTotalPage.Value);
            ds.ExtendedProperties.Add("TotalRecord", outputTotalRecord.Value);
            if (ds != null)
            {
                result = NetworkUtility.EncodeDataSet(ds);
            }
            else
            {
                string message = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDRETURNNULL");
                if (string.IsNullOrEmpty(message))
                {
                    message = "查询失败：返回记录集为空！";
                }
                result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(message)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return result;
        }

        return result;
    }
    /// <summary>
    /// 查询寄存商品收(提)货单
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    public string GetDepositVouch(string queryDecryptXml)
    {
         // Pages through receipt and pickup bills with dt_RM_DepositVouch. It binds eleven input
         // filters plus the two total outputs, in the same way as GetVIPCustDepositStocks. The
         // inputs are passed as found, so missing filters reach the procedure as empty strings,
         // except the page values, which must be numeric.
         string result;
        string beginTime = GetQueryFieldValue(queryDecryptXml, "fchrBegin");
        string endTime = GetQueryFieldValue(queryDecryptXml, "fchrEnd");
        string type = GetQueryFieldValue(queryDecryptXml, "ftinVouchType");
        // The VIP filter here is read from fchrVipConsumerIDs, the plural field name, not from
        // fchrVipConsumerID.
        string vipCode = GetQueryFieldValue(queryDecryptXml, "fchrVipConsumerIDs");
        string storeID = GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
        string itemID = GetQueryFieldValue(queryDecryptXml, "fchrItemID");
        string code = GetQueryFieldValue(queryDecryptXml, "fchrCode");
        string vipName = GetQueryFieldValue(queryDecryptXml, "fnarConsumerName");
        string vipMobilePhone = GetQueryFieldValue(queryDecryptXml, "fnarMobilePhone");
        string pageSize = GetQueryFieldValue(queryDecryptXml, "PageSize");
        string pageIndex = GetQueryFieldValue(queryDecryptXml, "PageIndex");
        try
        {
            System.Data.SqlClient.SqlParameter outputTotalPage = new System.Data.SqlClient.SqlParameter("@PageCount", System.Data.SqlDbType.Float);
            outputTotalPage.Direction = System.Data.ParameterDirection.Output;
            System.Data.SqlClient.SqlParameter outputTotalRecord = new System.Data.SqlClient.SqlParameter("@TotalRecord", System.Data.SqlDbType.Float);
            outputTotalRecord.Direction = System.Data.ParameterDirection.Output;

            System.Data.SqlClient.SqlParameter[] parms = {
                new System.Data.SqlClient.SqlParameter("@ftinVouchType", System.Data.SqlDbType.VarChar),
				new System.Data.SqlClient.SqlParameter("@fchrStoreDefineID", System.Data.SqlDbType.VarChar),
				new System.Data.SqlClient.SqlParameter("@fchrVipConsumerIDs", System.Data.SqlDbType.VarChar),
				new System.Data.SqlClient.SqlParameter("@fchrItemID", System.Data.SqlDbType.VarChar),
                new System.Data.SqlClient.SqlParameter("@fchrCode", System.Data.SqlDbType.NVarChar),
				new System.Data.SqlClient.SqlParameter("@fchrBegin", System.Data.SqlDbType.VarChar),
				new System.Data.SqlClient.SqlParameter("@fchrEnd", System.Data.SqlDbType.VarChar),
				new System.Data.SqlClient.SqlParameter("@fnarConsumerName", System.Data.SqlDbType.NVarChar),
                new System.Data.SqlClient.SqlParameter("@fnarMobilePhone", System.Data.SqlDbType.NVarChar),
                new System.Data.SqlClient.SqlParameter("@PageSize", System.Data.SqlDbType.Float),
				new System.Data.SqlClient.SqlParameter("@PageIndex", System.Data.SqlDbType.Float),
                outputTotalPage,outputTotalRecord
            };

            // Indices 0 to 10 follow the array order above, so inserting a parameter means
            // renumbering these assignments.
            parms[0].Value = type;
            parms[1].Value = storeID;
            parms[2].Value = vipCode;
            parms[3].Value = itemID;
            parms[4].Value = code;
            parms[5].Value = beginTime;
            parms[6].Value = endTime;
            parms[7].Value = vipName;
            parms[8].Value = vipMobilePhone;
            parms[9].Value = Convert.ToDouble(pageSize);
            parms[10].Value = Convert.ToDouble(pageIndex);

            DataSet ds = DatabaseUtility.RunProcRDset("dt_RM_DepositVouch", parms);
            ds.ExtendedProperties.Add("TotalPage", outputTotalPage.Value);
            ds.ExtendedProperties.Add("TotalRecord", outputTotalRecord.Value);
            if (ds != null)
            {
                result = NetworkUtility.EncodeDataSet(ds);
            }
            else
            {
                result = "<WebSeriveResult Empty='1'><Error></Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return result;
        }

        return result;
    }
    /// <summary>
    /// 查询寄存商品收(提)货单明细
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    public string GetDepositVouchDetail(string queryDecryptXml)
    {

        // Returns one receipt or pickup bill's detail. An empty fchrDepositID is rejected with a
        // localized message before any query runs.
        string result;
        string billID = GetQueryFieldValue(queryDecryptXml, "fchrDepositID");
        if (billID == null || billID == "")
        {
            string message = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_RETAILISNULL");
            if (string.IsNullOrEmpty(message))
            {
                message = "单据id为空，操作失败！";
            }
            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(message)) + "</Error></WebSeriveResult>";
            return result;
        }
        // SaveDepositVouch uses the same statement to return a bill after saving it.
        string strSQL = string.Format("exec dt_RM_DepositVouchDetail @fchrDepositID='{0}'", billID.Replace("'", "''"));
        try
        {
            DataSet ds = DatabaseUtility.ExecuteDataSet(strSQL);
            if (ds != null)
            {
                result = NetworkUtility.EncodeDataSet(ds);
            }
            else
            {
                string message = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDRETURNNULL");
                if (string.IsNullOrEmpty(message))
                {
                    message = "查询失败：返回记录集为空！";
                }
                result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(message)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return result;
        }

        return result;
    }
    /// <summary>
    /// 寄存商品调增(减)单
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    public string GetDepositAdjust(string queryDecryptXml)
    {
         // Has the same shape and the same filter names as GetDepositVouch, but calls
         // dt_RM_DepositAdjust.
         string result;
        string beginTime = GetQueryFieldValue(queryDecryptXml, "fchrBegin");
        string endTime = GetQueryFieldValue(queryDecryptXml, "fchrEnd");
        string type = GetQueryFieldValue(queryDecryptXml, "ftinVouchType");
        string vipCode = GetQueryFieldValue(queryDecryptXml, "fchrVipConsumerIDs");
        string storeID = GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
        string itemID = GetQueryFieldValue(queryDecryptXml, "fchrItemID");
        string code = GetQueryFieldValue(queryDecryptXml, "fchrCode");
        string vipName = GetQueryFieldValue(queryDecryptXml, "fnarConsumerName");
        string vipMobilePhone = GetQueryFieldValue(queryDecryptXml, "fnarMobilePhone");
        string pageSize = GetQueryFieldValue(queryDecryptXml, "PageSize");
        string pageIndex = GetQueryFieldValue(queryDecryptXml, "PageIndex");
        try
        {
            System.Data.SqlClient.SqlParameter outputTotalPage = new System.Data.SqlClient.SqlParameter("@PageCount", System.Data.SqlDbType.Float);
            outputTotalPage.Direction = System.Data.ParameterDirection.Output;
            System.Data.SqlClient.SqlParameter outputTotalRecord = new System.Data.SqlClient.SqlParameter("@TotalRecord", System.Data.SqlDbType.Float);
            outputTotalRecord.Direction = System.Data.ParameterDirection.Output;

            System.Data.SqlClient.SqlParameter[] parms = {
                new System.Data.SqlClient.SqlParameter("@fintAdjustType", System.Data.SqlDbType.VarChar),
				new System.Data.SqlClient.SqlParameter("@fchrStoreDefineID", System.Data.SqlDbType.VarChar),
				new System.Data.SqlClient.SqlParameter("@fchrVipConsumerIDs", System.Data.SqlDbType.VarChar),
				new System.Data.SqlClient.SqlParameter("@fchrItemID", System.Data.SqlDbType.VarChar),
                new System.Data.SqlClient.SqlParameter("@fchrCode", System.Data.SqlDbType.NVarChar),
				new System.Data.SqlClient.SqlParameter("@fchrBegin", System.Data.SqlDbType.VarChar),
				new System.Data.SqlClient.SqlParameter("@fchrEnd", System.Data.SqlDbType.VarChar),
				new System.Data.SqlClient.SqlParameter("@fnarConsumerName", System.Data.SqlDbType.NVarChar),
                new System.Data.SqlClient.SqlParameter("@fnarMobilePhone", System.Data.SqlDbType.NVarChar),
                new System.Data.SqlClient.SqlParameter("@PageSize", System.Data.SqlDbType.Float),
				new System.Data.SqlClient.SqlParameter("@PageIndex", System.Data.SqlDbType.Float),
                outputTotalPage,outputTotalRecord
            };

            // type, read from the ftinVouchType filter, fills @fintAdjustType.
            parms[0].Value = type;
            parms[1].Value = storeID;
            parms[2].Value = vipCode;
            parms[3].Value = itemID;
            parms[4].Value = code;
            parms[5].Value = beginTime;
            parms[6].Value = endTime;
            parms[7].Value = vipName;
            parms[8].Value = vipMobilePhone;
            parms[9].Value = Convert.ToDouble(pageSize);
            parms[10].Value = Convert.ToDouble(pageIndex);
            DataSet ds = DatabaseUtility.RunProcRDset("dt_RM_DepositAdjust", parms);
            ds.ExtendedProperties.Add("TotalPage", outputTotalPage.Value);
            ds.ExtendedProperties.Add("TotalRecord", outputTotalRecord.Value);
            if (ds != null)
            {
                result = NetworkUtility.EncodeDataSet(ds);
            }
            else
            {
                result = "<WebSeriveResult Empty='1'><Error></Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return result;
        }

        return result;
    }
    /// <summary>
    /// 寄存商品调增(减)单明细
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    public string GetDepositAdjustDetail(string queryDecryptXml)
    {
         // Returns the lines of one adjustment bill through dt_RM_DepositAdjustDetail. Unlike
         // GetDepositVouchDetail there is no empty-ID check, so a missing ID runs the procedure
         // with an empty string.
         string result;
        string fchrDepositAdjustID = GetQueryFieldValue(queryDecryptXml, "fchrDepositAdjustID");
        string strSQL = string.Format("exec dt_RM_DepositAdjustDetail @fchrDepositAdjustID='{0}'", fchrDepositAdjustID.Replace("'", "''"));
        try
        {
            DataSet ds = DatabaseUtility.ExecuteDataSet(strSQL);
            if (ds != null)
            {
                result = NetworkUtility.EncodeDataSet(ds);
            }
            else
            {
                string message = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDRETURNNULL");
                if (string.IsNullOrEmpty(message))
                {
                    message = "查询失败：返回记录集为空！";
                }
                result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(message)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return result;
        }

        return result;
    }
    /// <summary>
    /// 从DataSerivce获取服务器系统时间
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns>返回系统时间yyyy-MM-dd HH:mm:ss</returns>
    public string GetSysTime(string queryDecryptXml)
    {
        // Asks the ClsU8RMPublic component for the server time and returns it in the ServerTime
        // attribute. The component reports failure through retVar: an empty string means success,
        // and any other text is the error.
        string result = "";
        object retVar = "";
        string backiConnectionString = DatabaseUtility.GetBackConnectionString();

        U860RM_Public.U860RM_Public.ClsU8RMPublic obj = new U860RM_Public.U860RM_Public.ClsU8RMPublic();
        Tracer.WriteLine("取服务器时间：组件创建成功！");

        // The result is built before the error check and is replaced below if retVar came back
        // non-empty. Nothing in this method catches exceptions, so a failing component call is
        // handled by GetResult.
        result = "<WebSeriveResult ServerTime='" + obj.GetSysTime(ref retVar) + "'><Error></Error></WebSeriveResult>";

        Tracer.WriteLine("取服务器时间：组件方法调用结束！");

        // retVar starts as the empty string, so a component that leaves it unchanged counts as
        // success.
        string errMsg = retVar.ToString();

        if (errMsg != "")
        {
            Logger.WriteLine(errMsg);
            Tracer.WriteLine("取服务器时间失败：" + errMsg);
            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errMsg)) + "</Error></WebSeriveResult>";
            return result;
        }
        Tracer.WriteLine("取服务器时间成功！");
        return result;
    }
    /// <summary>
    /// 保存寄存单
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    public string SaveDepositVouch(string queryDecryptXml)
    {
        // Saves a deposit bill and returns its detail as read back from the database. The request
        // is the bill itself, with a /data/Head/Row element carrying fchrDepositID. Because such a
        // document does not start with <Root, GetResult routes it through a fintType MyFilter,
        // which GetElementsByTagName finds anywhere in the tree.
        string result = "";
        object msg = "";
        object retVar = "";
        string backiConnectionString = DatabaseUtility.GetBackConnectionString();

        U860RM_Public.U860RM_Public.ClsDeposit obj = new U860RM_Public.U860RM_Public.ClsDeposit();
        Tracer.WriteLine("寄存单保存：组件创建成功！");
        string depositID;
        System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
        // Parsing and the attribute read run outside any try, so a missing Head/Row node or
        // fchrDepositID attribute throws a NullReferenceException that GetResult reports.
        doc.LoadXml(queryDecryptXml);
        System.Xml.XmlNode node = doc.SelectSingleNode("/data/Head/Row");
        // The ID is read before saving because it is needed afterwards to query the bill again.
        depositID = node.Attributes["fchrDepositID"].Value;
        // The whole request text goes to the component over the back-end connection string, and
        // failure is signalled through the text in retVar rather than by an exception.
        obj.SaveDepositVouch(backiConnectionString, queryDecryptXml, ref msg, ref retVar);
        Tracer.WriteLine("寄存单保存：保存方法调用结束！");
        string errMsg = retVar.ToString();

        // On failure the detail query is skipped and the component's message is returned
        // Base64-encoded.
        if (errMsg != "")
        {
            Logger.WriteLine(errMsg);
            Tracer.WriteLine("寄存单保存失败：" + errMsg);

            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errMsg)) + "</Error></WebSeriveResult>";
            return result;
        }
        Tracer.WriteLine("寄存单保存成功！");
        // Reads the saved bill back with the same statement as GetDepositVouchDetail, so the
        // caller receives the stored rows rather than an echo of its input.
        string strSQL = string.Format("exec dt_RM_DepositVouchDetail @fchrDepositID='{0}'", depositID.Replace("'", "''"));
        try
        {
            DataSet ds = DatabaseUtility.ExecuteDataSet(strSQL);
            if (ds != null)
            {
                result = NetworkUtility.EncodeDataSet(ds);
            }
            else
            {
                string message = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDRETURNNULL");
                if (string.IsNullOrEmpty(message))
                {
                    message = "查询失败：返回记录集为空！";
                }
                result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(message)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return result;
        }
        return result;
    }
    /// <summary>
    /// 保存调整单
    /// </summary>
    /// <param name="queryDecryptXml"></param>
    /// <returns></returns>
    public string SaveDepositAdjust(string queryDecryptXml)
    {
        // Mirrors SaveDepositVouch for adjustment bills. It reads fchrDepositAdjustID from
        // /data/Head/Row, saves through ClsDeposit.SaveDepositAdjust, checks retVar, and then
        // returns the bill's detail from dt_RM_DepositAdjustDetail.
        string result = "";
        object msg = "";
        object retVar = "";
        string backiConnectionString = DatabaseUtility.GetBackConnectionString();

        U860RM_Public.U860RM_Public.ClsDeposit obj = new U860RM_Public.U860RM_Public.ClsDeposit();
        Tracer.WriteLine("寄存单调整保存：组件创建成功！");
        string depositAdjustID;
        System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
        doc.LoadXml(queryDecryptXml);
        System.Xml.XmlNode node = doc.SelectSingleNode("/data/Head/Row");
        // As in SaveDepositVouch, a missing node or attribute throws here, before the component is
        // called, so nothing is saved.
        depositAdjustID = node.Attributes["fchrDepositAdjustID"].Value;
        obj.SaveDepositAdjust(backiConnectionString, queryDecryptXml, ref msg, ref retVar);
        Tracer.WriteLine("寄存单调整保存：保存方法调用结束！");
        string errMsg = retVar.ToString();

        if (errMsg != "")
        {
            Logger.WriteLine(errMsg);
            Tracer.WriteLine("寄存单调整保存失败：" + errMsg);

            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errMsg)) + "</Error></WebSeriveResult>";
            return result;
        }
        Tracer.WriteLine("寄存单调整保存成功！");
        // Uses the same statement as GetDepositAdjustDetail and runs only after a successful save.
        string strSQL = string.Format("exec dt_RM_DepositAdjustDetail @fchrDepositAdjustID='{0}'", depositAdjustID.Replace("'", "''"));
        try
        {
            DataSet ds = DatabaseUtility.ExecuteDataSet(strSQL);
            if (ds != null)
            {
                result = NetworkUtility.EncodeDataSet(ds);
            }
            else
            {
                string message = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDRETURNNULL");
                if (string.IsNullOrEmpty(message))
                {
                    message = "查询失败：返回记录集为空！";
                }
                result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(message)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return result;
        }
        return result;
    }

    #region 根据key参数名查找
    /// <summary>
    /// 根据key参数名查找
    /// </summary>
    /// <param name="queryXml">xml格式</param>
    /// <param name="filedName">key参数名</param>
    /// <returns></returns>
    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        // Parses the whole request on every call and then scans all MyFilter elements anywhere in
        // the tree. It returns the Value of the first one whose Field equals filedName exactly,
        // with case counted. No match gives an empty string, never null, and callers rely on this
        // when they call Replace on the result.
        System.Xml.XmlDocument xd = new System.Xml.XmlDocument();
        xd.LoadXml(queryXml);
        System.Xml.XmlNodeList xn = xd.GetElementsByTagName("MyFilter");
        string result = "";
        foreach (System.Xml.XmlNode xNode in xn)
        {
            // Every MyFilter visited before a match must have a Field attribute, and the matching
            // one must have a Value attribute. A missing attribute throws NullReferenceException.
            if (xNode.Attributes["Field"].Value.ToString() == filedName)
            {
                result = xNode.Attributes["Value"].Value.ToString();
                return result;
            }
        }
        return "";
    }
    /// <summary>
    /// 根据key参数名查找
    /// </summary>
    /// <param name="queryXml">xml格式</param>
    /// <param name="filedName">key参数名</param>
    /// <returns></returns>
    private string GetQueryFieldValues(string queryXml, string filedName)
    {
        // Collects every MyFilter whose Field matches, skips empty values, and joins the rest into
        // a doubly quoted list for an exec string literal. For example, values A1 and O'K give
        // (''A1'',''O''''K''). With no non-empty match the result is the empty string.
        string result = "";
        string tmpResult = "";
        System.Xml.XmlDocument xd = new System.Xml.XmlDocument();
        xd.LoadXml(queryXml);
        System.Xml.XmlNodeList xn = xd.GetElementsByTagName("MyFilter");
        // i is one more than the number of values accepted so far. So i == 1 marks the first
        // value, and i > 1 means at least one value was added and the list needs its closing
        // parenthesis.
        int i = 1;
        foreach (System.Xml.XmlNode xNode in xn)
        {
            if (xNode.Attributes["Field"].Value.ToString() == filedName)
            {
                // Quotes become four because the list is later placed inside a quoted literal, and
                // the server's parse of that literal halves them once.
                tmpResult = xNode.Attributes["Value"].Value.ToString().Replace("'", "''''");
                if (tmpResult != "")
                {
                    if (i == 1)
                    {
                        result = "(''" + tmpResult + "''";
                    }
                    else
                    {
                        result = result + ",''" + tmpResult + "''";
                    }
                    i++;
                }
            }
        }
        if (i > 1)
        {
            result = result + ")";
        }
        return result;
    }
    #endregion
}
