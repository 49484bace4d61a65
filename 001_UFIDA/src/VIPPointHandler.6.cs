/*
 * Builds request text for external point and member queries and runs three stored-procedure
 * lookups for VIP consumption and point validity. Two methods produce JSON condition/pager/fields
 * requests for point-change records, one keyed by a single member id and a time, the other by the
 * mid of each node in a list. A third builds an XML ufinterface query from a node list. The three
 * private lookups read filter values from a decrypted XML query, bind them to SqlParameters, and
 * call DatabaseUtility.RunProcRDset. They return either NetworkUtility.EncodeDataSet output or a
 * <WebSeriveResult><Error> envelope that holds base64 UTF-8 text.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Utility;
using System.Xml;
using U8RM_LanguageLib;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;

/// <summary>
/// 获取積分变动单
/// </summary>
public partial class VIPPointHandler : WebServiceHandlerBase
{
    /// <summary>
    /// 拼接查询的xml
    /// </summary>
    /// <returns></returns>
    public string YiLiannewQueryDetailXml(string oid, string newtime)
    {
        // The request is built as JSON text even though the method names say xml. The same fields
        // list is used in TaldaVelQueryDetailXml, and both lists must change together if the reply
        // format changes.
        string xml = "{\"conditions\":[";
        // oid is concatenated into the JSON unescaped, so a quote or backslash in it changes the
        // request text; only this mid condition carries group 1.
        xml += "  {\"name\":\"mid\",\"value1\":\"" + oid + "\",\"type\":\"string\",\"op\":\"eq\" ,\"group\":1 },";
        xml += " {\"name\":\"source_type\",\"value1\":\"2\",\"type\":\"string\",\"op\":\"neq\" },";
        xml += " {\"name\":\"action_type\",\"value1\":\"22\",\"type\":\"string\",\"op\":\"neq\" },";
        // newtime is inserted verbatim under type datetime with op gt, so only records created
        // strictly after that value are requested; this last condition also closes the conditions
        // array.
        xml += " {\"name\":\"create_time\",\"value1\":\"" + newtime + "\",\"type\":\"datetime\",\"op\":\"gt\" }],";
        // Only page 1 with 1000 rows is asked for, so any rows beyond the first 1000 are not
        // returned by this request.
        xml += "\"pager\":{\"pageIndex\":1,\"pageSize\":" + 1000 + ",\"totalPage\":null,\"totalCount\":null}";
        xml += " ,";
        xml += "\"fields\":[";
        xml += "{\"name\":\"mid\"},";
        xml += "{\"name\":\"id\"},";
        xml += " {\"name\":\"action_type\"},";
        xml += " {\"name\":\"source_type\"},";
        // The date fields ask for the "Y-m-d H:i:s" format, so dates in the reply come back as
        // text in that layout rather than as a date type.
        xml += " {\"name\":\"point_change_time\",\"format\":\"Y-m-d H:i:s\"},";
        xml += " {\"name\":\"chang_points\"},";
        xml += " {\"name\":\"calculate_date\",\"format\":\"Y-m-d H:i:s\"},";
        xml += " {\"name\":\"effective_period\",\"format\":\"Y-m-d H:i:s\"},";
        xml += " {\"name\":\"source\"},";
        xml += " {\"name\":\"trade_code\"},";
        xml += " {\"name\":\"sum\"},";
        xml += " {\"name\":\"points_money\"},";
        xml += " {\"name\":\"memo\"},";
        xml += " {\"name\":\"out_sys_key\"},";
        // This field has no trailing comma so the array stays valid JSON; any field added after it
        // needs a comma added here.
        xml += " {\"name\":\"create_time\",\"format\":\"Y-m-d H:i:s\"}";
        xml += " ]";
        xml += "}";
        return xml;
    }
    /// <summary>
    /// Builds the same kind of JSON request for many members at once, with one mid eq condition per
    /// node that has a non-empty mid child and no create_time condition; returns "" when no node
    /// supplied a mid.
    /// </summary>
    public string TaldaVelQueryDetailXml(XmlNodeList oids)
    {
        string oid = "";
        // m starts at 1 and is incremented once per non-empty mid, so m > 1 at the end means at
        // least one mid condition was written.
        int m = 1;
        var conutsssidss = oids.Count;
        string filter = "{\"conditions\":[";
        foreach (XmlNode conu in oids)
        {
            // Each node must have a child element named mid; its InnerText is the member id used
            // in the condition.
            oid = conu.SelectSingleNode("mid").InnerText;
            if (!string.IsNullOrEmpty(oid))
            {
                // Example: nodes with mid "A", "" and "B" add two conditions, for A and B, each
                // with a trailing comma, and m ends at 3.
                filter = filter + "  {\"name\":\"mid\",\"value1\":\"" + oid + "\",\"type\":\"string\",\"op\":\"eq\" ,\"group\":1 },";
                m++;
            }

        }
        // These two exclusions follow the mid conditions, which is why every mid condition above
        // ends with a comma; the second one closes the conditions array.
        filter += " {\"name\":\"source_type\",\"value1\":\"2\",\"type\":\"string\",\"op\":\"neq\" },";
        filter += " {\"name\":\"action_type\",\"value1\":\"22\",\"type\":\"string\",\"op\":\"neq\" }],";
        // The page size here is 50000 rather than the 1000 used for the single-member request,
        // again with only page 1 requested.
        filter += "\"pager\":{\"pageIndex\":1,\"pageSize\":" + 50000 + ",\"totalPage\":null,\"totalCount\":null}";
        filter += " ,";
        filter += "\"fields\":[";
        filter += "{\"name\":\"mid\"},";
        filter += "{\"name\":\"id\"},";
        filter += " {\"name\":\"action_type\"},";
        filter += " {\"name\":\"source_type\"},";
        filter += " {\"name\":\"point_change_time\",\"format\":\"Y-m-d H:i:s\"},";
        filter += " {\"name\":\"chang_points\"},";
        filter += " {\"name\":\"calculate_date\",\"format\":\"Y-m-d H:i:s\"},";
        filter += " {\"name\":\"effective_period\",\"format\":\"Y-m-d H:i:s\"},";
        filter += " {\"name\":\"source\"},";
        filter += " {\"name\":\"trade_code\"},";
        filter += " {\"name\":\"sum\"},";
        filter += " {\"name\":\"points_money\"},";
        filter += " {\"name\":\"memo\"},";
        filter += " {\"name\":\"out_sys_key\"},";
        filter += " {\"name\":\"create_time\",\"format\":\"Y-m-d H:i:s\"}";
        filter += " ]";
        filter += "}";
        // With no usable mid the built filter is discarded and "" is returned, so callers must
        // check for an empty string before sending.
        if (m > 1)
        {
            return filter;
        }
        else
            return "";
    }
    /// <summary>
    /// Builds a ufinterface XML query on vm_feedetail with one omemberid '=' field per non-empty
    /// node text, joined by logic='or', and the sender value placed in the root's sender attribute.
    /// </summary>
    public string CreateBackQueryDetailXml(string sender, XmlNodeList oids)
    {
        string oid = "";
        // Unlike the JSON builder, m here counts every node, empty or not, so that it can be
        // compared against the total node count.
        int m = 1;
        int conuts = oids.Count;
        // The header sets maxdataitems='2000' and paginate='0', and the sender and each oid are
        // concatenated into attribute values without XML escaping.
        string filter = "<?xml version='1.0' encoding='utf-8'?> \r\n                                <ufinterface  sender='" + sender + "' receiver='u8'  roottag='vm_feedetail' proc='query'  maxdataitems='2000'  needpage='' codeexchanged='n' paginate='0' > \r\n                               <vm_feedetail importfile='' exportfile='' code='' bincrementout='n'> ";
        foreach (XmlNode conu in oids)
        {
            oid = conu.InnerText;
            if (!string.IsNullOrEmpty(oid))
            {
                // Example with three non-empty nodes: the first two fields get logic='or' and the
                // third, where m equals 3, gets logic=''.
                if (m == conuts)
                {
                    filter = filter + " <field name='omemberid' operation='=' value='" + oid + "' logic='' /> ";
                }
                else
                {
                    filter = filter + " <field name='omemberid' operation='=' value='" + oid + "' logic='or' /> ";
                }
            }
            // m advances for every node, including skipped empty ones, so the count stays aligned
            // with the nodes' positions in the list.
            m++;

        }
        // The closing tags are appended even when no field was written, giving a query with no
        // field conditions.
        filter += "</vm_feedetail>  </ufinterface>";
        return filter;
    }
    /// <summary>
    /// 查询会员消费时段
    /// </summary>
    /// <returns></returns>
    private string GetVipConsumeDetail(string queryDecryptXml)
    {
        // One array per filter field, each sized to the number of Filter elements and indexed by
        // the Filter's position; only index 0 is read later.
        string[] fchrStoreDefineID, VipConsumerID, ResultType, TmBegin, TmEnd, ItemID, Item;
        string outString = "";
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(queryDecryptXml);
        // GetElementsByTagName matches Filter elements at any depth in the document, in document
        // order.
        XmlNodeList FilterList = xmlDoc.GetElementsByTagName("Filter");
        int FilterCount = FilterList.Count;
        fchrStoreDefineID = new string[FilterCount];
        VipConsumerID = new string[FilterCount];
        ResultType = new string[FilterCount];
        TmBegin = new string[FilterCount];
        TmEnd = new string[FilterCount];
        ItemID = new string[FilterCount];
        Item = new string[FilterCount];
        //保存解析的值到数组中
        int i = 0;
        string errorMsg = "";
        XmlNode xNode;
        foreach (XmlNode f in FilterList)
        {
            // The store id is taken from a fchrStoreDefineID MyFilter and, when that is absent,
            // from a StoreID MyFilter.
            xNode = f.SelectSingleNode("MyFilter[@Field='fchrStoreDefineID']");
            if (xNode != null)
            {
                // A matching MyFilter must carry a Value attribute; this read happens outside the
                // try block below.
                fchrStoreDefineID[i] = xNode.Attributes["Value"].Value;
            }
            else
            {
                xNode = f.SelectSingleNode("MyFilter[@Field='StoreID']");
                if (xNode != null)
                {
                    fchrStoreDefineID[i] = xNode.Attributes["Value"].Value;
                }
            }
            // Fields whose MyFilter is missing stay null in their array slot and are passed to the
            // procedure as that null.
            xNode = f.SelectSingleNode("MyFilter[@Field='VipConsumerID']");
            if (xNode != null)
            {
                VipConsumerID[i] = xNode.Attributes["Value"].Value;
            }
            xNode = f.SelectSingleNode("MyFilter[@Field='ResultType']");
            if (xNode != null)
            {
                ResultType[i] = xNode.Attributes["Value"].Value;
            }
            xNode = f.SelectSingleNode("MyFilter[@Field='TmBegin']");
            if (xNode != null)
            {
                TmBegin[i] = xNode.Attributes["Value"].Value;
            }
            xNode = f.SelectSingleNode("MyFilter[@Field='TmEnd']");
            if (xNode != null)
            {
                TmEnd[i] = xNode.Attributes["Value"].Value;
            }
            xNode = f.SelectSingleNode("MyFilter[@Field='ItemID']");
            if (xNode != null)
            {
                ItemID[i] = xNode.Attributes["Value"].Value;
            }
            xNode = f.SelectSingleNode("MyFilter[@Field='Item']");
            if (xNode != null)
            {
                Item[i] = xNode.Attributes["Value"].Value;
            }
            // i moves to the next slot for each Filter element, so later Filters fill later slots
            // that the procedure call ignores.
            i++;
        }
        //调用存储过程并返回查询结果
        try
        {
            // With no Filter elements at all the arrays have length 0, so this [0] access throws
            // inside the try and the catch returns the exception message as an error.
            if (string.IsNullOrEmpty(VipConsumerID[0]))
            {
                // The message is looked up by resource key for languageType, and the Chinese
                // literal is used only when the lookup gives null or empty.
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDVIPIDNULL");
                if (string.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "传入的参数错误：会员ID[VipConsumerID]为空！";
                }
                // Errors are returned as base64 of the UTF-8 message inside
                // <WebSeriveResult><Error>, the same envelope every lookup in this class uses.
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            if (string.IsNullOrEmpty(ResultType[0]))
            {
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_OPERATORTYPENULL");
                if (string.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "传入的参数错误：操作类型[ResultType]为空！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
            // All seven parameters are VarChar with no size, and their order matches the array
            // slot order used for values below.
            SqlParameter[] param = new SqlParameter[7];
            param[0] = new SqlParameter("@StoreID", SqlDbType.VarChar);
            param[1] = new SqlParameter("@VipConsumerID", SqlDbType.VarChar);
            param[2] = new SqlParameter("@ResultType", SqlDbType.VarChar);
            param[3] = new SqlParameter("@TmBegin", SqlDbType.VarChar);
            param[4] = new SqlParameter("@TmEnd", SqlDbType.VarChar);
            param[5] = new SqlParameter("@ItemID", SqlDbType.VarChar);
            param[6] = new SqlParameter("@Item", SqlDbType.VarChar);
            param[0].Value = fchrStoreDefineID[0];
            param[1].Value = VipConsumerID[0];
            param[2].Value = ResultType[0];
            param[3].Value = TmBegin[0];
            param[4].Value = TmEnd[0];
            param[5].Value = ItemID[0];
            param[6].Value = Item[0];
            // The result is kept in the handler member dsStoredCard rather than a local, so it
            // stays on the handler after the call.
            dsStoredCard = DatabaseUtility.RunProcRDset("procGetVipConsumeDetail", param);
            if (dsStoredCard != null)
            {
                // A non-null DataSet is returned encoded; an empty DataSet still goes down this
                // path, not the error path.
                outString = NetworkUtility.EncodeDataSet(dsStoredCard);
                return outString;
            }
            else
            {
                // Only a null result from RunProcRDset reaches this error.
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDRETURNNULL");
                if (string.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "查询失败：返回记录集为空！";
                }
                outString = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            // Any exception, including failed database calls, is logged and returned as an error
            // envelope instead of being rethrown.
            Logger.WriteLine(ex.Message);
            outString = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
        return outString;
    }

    /// <summary>
    /// 查询消费时的可用积分
    /// </summary>
    /// <returns></returns>
    private string GetValidPointForSale(string queryDecryptXml)
    {
        string errorMsg;
        // Each value is read through GetQueryFieldValue by field name, and the result is compared
        // with "" below to detect a missing field.
        string VipConsumerID = GetQueryFieldValue(queryDecryptXml, "VipConsumerID");
        string fchrStoreDefineID = GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
        // As in GetVipConsumeDetail, StoreID is the fallback for fchrStoreDefineID, though the
        // store id read here is not passed to the procedure.
        if (fchrStoreDefineID == "")
        {
            fchrStoreDefineID = GetQueryFieldValue(queryDecryptXml, "StoreID");
        }
        string StartDate = GetQueryFieldValue(queryDecryptXml, "StartDate");
        string Days = GetQueryFieldValue(queryDecryptXml, "Days");
        string Status = GetQueryFieldValue(queryDecryptXml, "Status");

        //调用存储过程并返回查询结果
        try
        {
            // VipConsumerID is the only field checked before the call; StartDate and Days are
            // converted without a check.
            if (VipConsumerID != "")
            {
                SqlParameter[] param = new SqlParameter[4];
                param[0] = new SqlParameter("@fchrVIPConsumerID", SqlDbType.NVarChar, 50);
                param[1] = new SqlParameter("@fdtmAlert", SqlDbType.DateTime);
                param[2] = new SqlParameter("@fintBeforeAlert", SqlDbType.Int);
                param[3] = new SqlParameter("@fchrStatus", SqlDbType.TinyInt);
                param[0].Value = VipConsumerID;
                // An empty or malformed StartDate or Days makes Convert throw FormatException,
                // which the catch turns into an error envelope.
                param[1].Value = Convert.ToDateTime(StartDate);
                param[2].Value = Convert.ToInt32(Days);
                // Status is optional: empty sends DBNull, otherwise it is parsed as Int32 and
                // assigned to a TinyInt parameter.
                if (!string.IsNullOrEmpty(Status))
                {
                    param[3].Value = Convert.ToInt32(Status);
                }
                else
                {
                    param[3].Value = DBNull.Value;
                }
                // StartDate is bound to @fdtmAlert and Days to @fintBeforeAlert, so the request
                // field names differ from the procedure's parameter names.
                DataSet dsValidPoint = DatabaseUtility.RunProcRDset("s_U8RM_GetValidPoint", param);
                if (dsValidPoint != null)
                {
                    String outString = NetworkUtility.EncodeDataSet(dsValidPoint);
                    return outString;
                }
                else
                {
                    errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDRETURNNULL");
                    if (string.IsNullOrEmpty(errorMsg))
                    {
                        errorMsg = "查询失败：返回记录集为空！";
                    }
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
                }
            }
            else
            {
                // Unlike the other errors, this message is not looked up by language and always
                // uses the Chinese text.
                errorMsg = "查询失败：传入参数[VipConsumerID]不能为空！";
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception exc)
        {
            Logger.WriteLine(exc.Message);
            // The exception message itself is base64-encoded and returned, so callers see
            // conversion and database errors in the same envelope.
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(exc.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 查询可用积分有效期提示
    /// </summary>
    /// <returns></returns>
    private string GetValidPointForQuery(string queryDecryptXml)
    {
        string errorMsg;
        // para[i] feeds param[i] one to one, so both 72-entry lists and the loop bound must change
        // together when a field is added.
        string[] para = new string[72];
        // fdtmAlert and fintBeforeAlert are the only typed fields; every other slot goes to the
        // procedure as text.
        para[0] = GetQueryFieldValue(queryDecryptXml, "fdtmAlert");
        para[1] = GetQueryFieldValue(queryDecryptXml, "fintBeforeAlert");
        para[2] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCardClassIDS");
        para[3] = GetQueryFieldValue(queryDecryptXml, "fchrDigStoreIDS");
        para[4] = GetQueryFieldValue(queryDecryptXml, "fchrVIPConsumerID");
        para[5] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCardCode");
        para[6] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine1");
        para[7] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine2");
        para[8] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine3");
        para[9] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine4");
        para[10] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine5");
        para[11] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine6");
        para[12] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine7");
        para[13] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine8");
        para[14] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine9");
        para[15] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine10");
        para[16] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine11");
        para[17] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine12");
        para[18] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine13");
        para[19] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine14");
        para[20] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine15");
        para[21] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine16");
        para[22] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine17");
        para[23] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine18");
        para[24] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine19");
        para[25] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine20");
        // For definitions 21 to 26 the request carries Start/End pairs, which bind to the
        // procedure's Min/Max parameters in the same order.
        para[26] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine21Start");
        para[27] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine21End");
        para[28] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine22Start");
        para[29] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine22End");
        para[30] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine23Start");
        para[31] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine23End");
        para[32] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine24Start");
        para[33] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine24End");
        para[34] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine25Start");
        para[35] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine25End");
        para[36] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine26Start");
        para[37] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine26End");
        para[38] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine27");
        para[39] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine28");
        para[40] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine29");
        para[41] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine30");
        para[42] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine31");
        para[43] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine32");
        para[44] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine33");
        para[45] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine34");
        para[46] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine35");
        para[47] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine36");
        para[48] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine37");
        para[49] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine38");
        para[50] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine39");
        para[51] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine40");
        para[52] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine41");
        para[53] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine42");
        para[54] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine43");
        para[55] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine44");
        para[56] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine45");
        para[57] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine46");
        para[58] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine47");
        para[59] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine48");
        para[60] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine49");
        para[61] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine50");
        para[62] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine51");
        para[63] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine52");
        para[64] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine53");
        para[65] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine54");
        para[66] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine55");
        para[67] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine56");
        para[68] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine57");
        para[69] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine58");
        para[70] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine59");
        para[71] = GetQueryFieldValue(queryDecryptXml, "fchrVIPCusDefine60");
        //调用存储过程并返回查询结果
        try
        {
            // Parameter names (@Def1 onward) differ from the request field names
            // (fchrVIPCusDefine1 onward); only array position links them.
            SqlParameter[] param = new SqlParameter[72];
            param[0] = new SqlParameter("@fdtmAlert", SqlDbType.DateTime);
            param[1] = new SqlParameter("@fintBeforeAlert", SqlDbType.Int);
            // The two id-list parameters allow 2000 characters because they receive the wrapped
            // lists built below, not the raw input.
            param[2] = new SqlParameter("@fchrVIPCardClassIDS", SqlDbType.NVarChar, 2000);
            param[3] = new SqlParameter("@fchrDigStoreIDS", SqlDbType.NVarChar, 2000);
            param[4] = new SqlParameter("@fchrVIPConsumerID", SqlDbType.NVarChar, 50);
            param[5] = new SqlParameter("@fchrVIPCardCode", SqlDbType.NVarChar, 30);
            // Definitions 1 to 26 and their Min/Max bounds are sized 400, while 27 to 60 are sized
            // 200.
            param[6] = new SqlParameter("@Def1", SqlDbType.NVarChar, 400);
            param[7] = new SqlParameter("@Def2", SqlDbType.NVarChar, 400);
            param[8] = new SqlParameter("@Def3", SqlDbType.NVarChar, 400);
            param[9] = new SqlParameter("@Def4", SqlDbType.NVarChar, 400);
            param[10] = new SqlParameter("@Def5", SqlDbType.NVarChar, 400);
            param[11] = new SqlParameter("@Def6", SqlDbType.NVarChar, 400);
            param[12] = new SqlParameter("@Def7", SqlDbType.NVarChar, 400);
            param[13] = new SqlParameter("@Def8", SqlDbType.NVarChar, 400);
            param[14] = new SqlParameter("@Def9", SqlDbType.NVarChar, 400);
            param[15] = new SqlParameter("@Def10", SqlDbType.NVarChar, 400);
            param[16] = new SqlParameter("@Def11", SqlDbType.NVarChar, 400);
            param[17] = new SqlParameter("@Def12", SqlDbType.NVarChar, 400);
            param[18] = new SqlParameter("@Def13", SqlDbType.NVarChar, 400);
            param[19] = new SqlParameter("@Def14", SqlDbType.NVarChar, 400);
            param[20] = new SqlParameter("@Def15", SqlDbType.NVarChar, 400);
            param[21] = new SqlParameter("@Def16", SqlDbType.NVarChar, 400);
            param[22] = new SqlParameter("@Def17", SqlDbType.NVarChar, 400);
            param[23] = new SqlParameter("@Def18", SqlDbType.NVarChar, 400);
            param[24] = new SqlParameter("@Def19", SqlDbType.NVarChar, 400);
            param[25] = new SqlParameter("@Def20", SqlDbType.NVarChar, 400);
            param[26] = new SqlParameter("@Def21Min", SqlDbType.NVarChar, 400);
            param[27] = new SqlParameter("@Def21Max", SqlDbType.NVarChar, 400);
            param[28] = new SqlParameter("@Def22Min", SqlDbType.NVarChar, 400);
            param[29] = new SqlParameter("@Def22Max", SqlDbType.NVarChar, 400);
            param[30] = new SqlParameter("@Def23Min", SqlDbType.NVarChar, 400);
            param[31] = new SqlParameter("@Def23Max", SqlDbType.NVarChar, 400);
            param[32] = new SqlParameter("@Def24Min", SqlDbType.NVarChar, 400);
            param[33] = new SqlParameter("@Def24Max", SqlDbType.NVarChar, 400);
            param[34] = new SqlParameter("@Def25Min", SqlDbType.NVarChar, 400);
            param[35] = new SqlParameter("@Def25Max", SqlDbType.NVarChar, 400);
            param[36] = new SqlParameter("@Def26Min", SqlDbType.NVarChar, 400);
            param[37] = new SqlParameter("@Def26Max", SqlDbType.NVarChar, 400);
            param[38] = new SqlParameter("@Def27", SqlDbType.NVarChar, 200);
            param[39] = new SqlParameter("@Def28", SqlDbType.NVarChar, 200);
            param[40] = new SqlParameter("@Def29", SqlDbType.NVarChar, 200);
            param[41] = new SqlParameter("@Def30", SqlDbType.NVarChar, 200);
            param[42] = new SqlParameter("@Def31", SqlDbType.NVarChar, 200);
            param[43] = new SqlParameter("@Def32", SqlDbType.NVarChar, 200);
            param[44] = new SqlParameter("@Def33", SqlDbType.NVarChar, 200);
            param[45] = new SqlParameter("@Def34", SqlDbType.NVarChar, 200);
            param[46] = new SqlParameter("@Def35", SqlDbType.NVarChar, 200);
            param[47] = new SqlParameter("@Def36", SqlDbType.NVarChar, 200);
            param[48] = new SqlParameter("@Def37", SqlDbType.NVarChar, 200);
            param[49] = new SqlParameter("@Def38", SqlDbType.NVarChar, 200);
            param[50] = new SqlParameter("@Def39", SqlDbType.NVarChar, 200);
            param[51] = new SqlParameter("@Def40", SqlDbType.NVarChar, 200);
            param[52] = new SqlParameter("@Def41", SqlDbType.NVarChar, 200);
            param[53] = new SqlParameter("@Def42", SqlDbType.NVarChar, 200);
            param[54] = new SqlParameter("@Def43", SqlDbType.NVarChar, 200);
            param[55] = new SqlParameter("@Def44", SqlDbType.NVarChar, 200);
            param[56] = new SqlParameter("@Def45", SqlDbType.NVarChar, 200);
            param[57] = new SqlParameter("@Def46", SqlDbType.NVarChar, 200);
            param[58] = new SqlParameter("@Def47", SqlDbType.NVarChar, 200);
            param[59] = new SqlParameter("@Def48", SqlDbType.NVarChar, 200);
            param[60] = new SqlParameter("@Def49", SqlDbType.NVarChar, 200);
            param[61] = new SqlParameter("@Def50", SqlDbType.NVarChar, 200);
            param[62] = new SqlParameter("@Def51", SqlDbType.NVarChar, 200);
            param[63] = new SqlParameter("@Def52", SqlDbType.NVarChar, 200);
            param[64] = new SqlParameter("@Def53", SqlDbType.NVarChar, 200);
            param[65] = new SqlParameter("@Def54", SqlDbType.NVarChar, 200);
            param[66] = new SqlParameter("@Def55", SqlDbType.NVarChar, 200);
            param[67] = new SqlParameter("@Def56", SqlDbType.NVarChar, 200);
            param[68] = new SqlParameter("@Def57", SqlDbType.NVarChar, 200);
            param[69] = new SqlParameter("@Def58", SqlDbType.NVarChar, 200);
            param[70] = new SqlParameter("@Def59", SqlDbType.NVarChar, 200);
            param[71] = new SqlParameter("@Def60", SqlDbType.NVarChar, 200);

            // Card class ids arrive comma separated; example "A,B" becomes ('A','B').
            if (!string.IsNullOrEmpty(para[2]))
            {
                para[2] = BuildSqlInList(para[2].ToString(), ",");
            }
            if (!string.IsNullOrEmpty(para[3]))
            {
                // Store ids are split on the three-character text ',' instead, so input A','B
                // becomes ('A','B') while "A,B" stays one item, ('A,B').
                para[3] = BuildSqlInList(para[3], "','");
            }

            // Any empty slot is sent as DBNull rather than an empty string, so the procedure sees
            // NULL for every field left out of the request.
            for (int i = 0; i < 72; i++)
            {
                if (i == 0)
                {
                    if (string.IsNullOrEmpty(para[i]))
                    {
                        param[i].Value = DBNull.Value;
                    }
                    else
                    {
                        // A non-empty but malformed date or number throws here, inside the try,
                        // and comes back as an error envelope.
                        param[i].Value = Convert.ToDateTime(para[i]);
                    }
                }
                else if (i == 1)
                {
                    if (string.IsNullOrEmpty(para[i]))
                    {
                        param[i].Value = DBNull.Value;
                    }
                    else
                    {
                        param[i].Value = Convert.ToInt32(para[i]);
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(para[i]))
                    {
                        param[i].Value = DBNull.Value;
                    }
                    else
                    {
                        // Text fields, including the two lists already wrapped above, are passed
                        // as strings with their declared NVarChar sizes.
                        param[i].Value = para[i];
                    }
                }
            }
            // All 72 parameters are always supplied, each either holding a value or DBNull.
            DataSet dsValidAlert = DatabaseUtility.RunProcRDset("s_U8RM_QueryVIPPointValidAlert", param);
            if (dsValidAlert != null)
            {
                string outString = NetworkUtility.EncodeDataSet(dsValidAlert);
                return outString;
            }
            else
            {
                // As in the other lookups, only a null DataSet is reported as an empty result.
                errorMsg = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDRETURNNULL");
                if (string.IsNullOrEmpty(errorMsg))
                {
                    errorMsg = "查询失败：返回记录集为空！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(errorMsg)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception exc)
        {
            Logger.WriteLine(exc.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(exc.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// Turns a delimited string into a parenthesised, single-quoted SQL list text, doubling single
    /// quotes inside each item.
    /// </summary>
    private static string BuildSqlInList(string value, string separator)
    {
        // StringSplitOptions.None keeps empty items, so "A,,B" with separator "," gives
        // ('A','','B').
        string[] items = value.Split(new string[] { separator }, StringSplitOptions.None);
        for (int i = 0; i < items.Length; i++)
        {
            // Each embedded quote is doubled, so an item O'K becomes O''K and stays a single
            // quoted literal in the list.
            items[i] = items[i].Replace("'", "''");
        }
        // Items are always joined with ',' whatever the input separator was; example items A and B
        // give ('A','B').
        return "('" + string.Join("','", items) + "')";
    }
}
