/*
 * Moves VIP consumer and point data between the local database and an external back system, and
 * reads and updates a consumer's point balance. U8SaveVipconsumer loads one consumer through a
 * stored procedure and sends it to the back system. For UEConnectType "3" it sends an XML
 * ufinterface envelope; for any other value except "1" it sends a JSON array to the UE member
 * upload. It then stores the returned member id in vipconsumer.fintWechatID. UpdateVipPointInfo
 * parses the Filter nodes of a request, validates them and checks the balance, then calls
 * dt_RM_UpdateVIPConsumerPoint once per node; with connect type "2" it pushes each returned set
 * through setUEVipRecord1 (synchronously) or setUEVipRecord (on a delegate's BeginInvoke), and
 * both mark the pushed VIPPointRecord rows fbitExport=1 only when no error comes back.
 * GetVipPointInfo and UpdateVipPointInfo both write the shared dsStoredCard field before reading
 * it.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Web;
using System.Xml;
using UFIDA.Retail.Utility;
using System.Text;
using System.Collections;
using UFIDA.U8.RM.Lib.Business.U8RM_TaldaVel;
using Newtonsoft.Json;

public partial class VIPPointHandler : WebServiceHandlerBase
{
    /// <summary>
    /// AppServer to U8 设置客户
    /// </summary>
    /// <param name="UEConnectType">1 UEAPP 2 UEOL 3 U8</param>
    /// <param name="fchrAccountID">AccountID</param>
    /// <param name="fchrvipconsumerid">ID</param>
    /// <param name="fchrstoreid">门店</param>
    /// <returns></returns>
    private string U8SaveVipconsumer(string UEConnectType, string fchrAccountID, string fchrvipconsumerid, string fchrstoreid, ref string error)
    {
        // Returns the member id from the back system, or "" when the local row is missing, no
        // sender code exists, the call yields no id, or connect type is "1". On the UE path an
        // auth failure instead returns a Base64 error envelope, so a caller must tell an id apart
        // from that XML.
        string strVipSql = "";
        string fChrWechatID = "";
        string result = "";
        string webservicelog = "";
        error = "";
        XmlDocument xmlDoc = new XmlDocument();
        DataSet ds;
        SqlParameter[] sqlparam = new SqlParameter[] { new SqlParameter("@fchrVIPConsumerID", SqlDbType.VarChar) };
        sqlparam[0].Value = fchrvipconsumerid;

        // Only row 0 of table 0 is read below, so an empty or missing result ends the method here
        // with "" and no remote call.
        ds = DatabaseUtility.RunProcRDset("procGetInsertU8VipConsumer", sqlparam);
        if (ds == null || ds.Tables.Count < 1 || ds.Tables[0].Rows.Count < 1)//查询本地记录失败,返回
            return "";

        //U8服务V6.0接口 对接U8系统  传会员数据 返回u8wechatmemberid
        O2OU8Handler o2ou8 = new O2OU8Handler();
        // Connect type "1" skips both pushes; fChrWechatID stays "", so no update runs and "" is
        // returned.
        if (UEConnectType != "1")
        {
            if (UEConnectType == "3")
            {
                // GetEAICode supplies the sender attribute of the envelope; an empty code stops
                // the method before any XML is built or sent.
                string strSender = scUE.GetEAICode();
                if (strSender == "")
                {
                    return "";
                }
                // 构建xml查询语句
                string strIn = ds.GetXml();
                // The dataset's root element wraps one element per row; ChildNodes[0] is the first
                // row, and its InnerXml, one child element per column, becomes the header body
                // below.
                xmlDoc.LoadXml(strIn);
                string token = U8BackSystemAgent.getU8Token();
                // A proc='query' envelope with roottag vm_member, carrying the sender code and the
                // token from getU8Token as attributes.
                string strXmlField = "  <?xml version='1.0' encoding='utf-8' ?>  <ufinterface roottag='vm_member' billtype='' docid='' receiver='u8' sender='" + strSender + "' proc='query' codeexchanged='N' exportneedexch='N' version='2.0' SynFlag='1' family='基础档案'  from_account='lsfx' accesss_token='" + token + "'> <vm_member>";

                strXmlField += " <header>";
                strXmlField += xmlDoc.DocumentElement.ChildNodes[0].InnerXml;
                strXmlField += "</header>";
                strXmlField += "</vm_member>";
                strXmlField += " </ufinterface>";
                Tracer.WriteLine("同步U8会员！");
                // The reply is loaded as XML at once, so a reply that is not well-formed XML
                // throws here and leaves the method.
                result = o2ou8.GetResultFromBack(strXmlField, ref error, ref webservicelog);
                xmlDoc.LoadXml(result);
                // The id is read from the wechatmemberid attribute of item/parames under the
                // reply's root; if the node or attribute is missing, empty, or error was set,
                // fChrWechatID stays "".
                XmlNode nodeParams = xmlDoc.DocumentElement.SelectSingleNode("item/parames");
                if (nodeParams != null)
                {
                    try
                    {
                        if (error == "" && nodeParams.Attributes["wechatmemberid"] != null && nodeParams.Attributes["wechatmemberid"].Value.ToString() != "")
                        {
                            fChrWechatID = nodeParams.Attributes["wechatmemberid"].Value.ToString();
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteLine(ex.Message);
                    }
                }
            }
            else
            {
                // The mapping's keys are column names of the consumer row and its values are JSON
                // property names; each non-empty mapped column is appended after phone.
                Hashtable htUer = getUserDefChange();//获取自定义项映射
                object valueTemp = "";
                // GetUEAuth looks up the access token and secret for the store; both are passed to
                // the member upload below, and a lookup error ends the method with a Base64
                // envelope.
                TaldaVelTokInfo taldaVelTokInfo = StoredCardHandlerUE.GetUEAuth("", "", fchrstoreid, ref error);//查询更新身份信息与门店编码
                if (!string.IsNullOrEmpty(error))
                {
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(error)) + "</Error></WebSeriveResult>";
                }

                string email = "", birthday = "", store_code = "";
                // A database NULL arrives as DBNull.Value, which is not null and whose ToString is
                // "", so a NULL email, birthday or store code becomes an empty string.
                if (ds.Tables[0].Rows[0]["cemail"] != null)
                {
                    email = ds.Tables[0].Rows[0]["cemail"].ToString();
                }
                if (ds.Tables[0].Rows[0]["dbirthdate"] != null)
                {
                    birthday = ds.Tables[0].Rows[0]["dbirthdate"].ToString();
                }
                if (ds.Tables[0].Rows[0]["cretailstorecode"] != null)
                {
                    store_code = ds.Tables[0].Rows[0]["cretailstorecode"].ToString();
                }
                // Builds a one-element JSON array by string concatenation, e.g. [{"username":
                // "123",...,"phone": "123"}]; username and phone both take cmobilephone.
                string sb = "[{";
                sb += "\"username\": \"" + ds.Tables[0].Rows[0]["cmobilephone"].ToString() + "\",";
                sb += "\"realname\": \"" + ds.Tables[0].Rows[0]["cname"].ToString() + "\",";
                sb += "\"password\": \"\",";
                sb += "\"level_code\": \"" + ds.Tables[0].Rows[0]["cgradecode"].ToString() + "\",";
                // source_type is always "2" and password is always empty in this payload.
                sb += "\"source_type\": \"2\",";
                sb += "\"out_code\": \"" + ds.Tables[0].Rows[0]["retailguid"].ToString() + "\",";
                sb += "\"is_stop\": \"" + ds.Tables[0].Rows[0]["bstop"].ToString() + "\",";

                sb += "\"birthday\": \"" + birthday + "\",";
                sb += "\"email\": \"" + email + "\",";
                sb += "\"store_code\": \"" + store_code + "\",";
                sb += "\"receive_time\": \"" + ds.Tables[0].Rows[0]["fdtmapplytime"].ToString() + "\",";
                sb += "\"create_time\": \"" + ds.Tables[0].Rows[0]["fdtmaddtime"].ToString() + "\",";
                // As with email, DBNull passes this test, so the recommend fields are always
                // written, as "" when the column is NULL.
                if (ds.Tables[0].Rows[0]["retailrecommendguid"] != null)
                {
                    sb += "\"recommend_out_code\": \"" + ds.Tables[0].Rows[0]["retailrecommendguid"].ToString() + "\",";
                }
                if (ds.Tables[0].Rows[0]["retailrecommenddate"] != null)
                {
                    sb += "\"recommend_time\": \"" + ds.Tables[0].Rows[0]["retailrecommenddate"].ToString() + "\",";
                }
                if (ds.Tables[0].Rows[0]["csex"] != null)
                {
                    // Maps the stored sex text to a code: "女" gives 2, "男" gives 1, anything else,
                    // including "" from NULL, gives 3.
                    if (ds.Tables[0].Rows[0]["csex"].ToString().Equals("女"))
                    {
                        sb += "\"sex\": \"2\",";
                    }
                    else if (ds.Tables[0].Rows[0]["csex"].ToString().Equals("男"))
                    {
                        sb += "\"sex\": \"1\",";
                    }
                    else
                    {
                        sb += "\"sex\": \"3\",";
                    }
                }
                // phone is the last fixed property and has no trailing comma, so every mapped
                // extra below starts with its own leading comma.
                sb += "\"phone\": \"" + ds.Tables[0].Rows[0]["cmobilephone"].ToString() + "\"";
                if (htUer != null)
                {
                    foreach (DictionaryEntry item in htUer)//遍历自定义映射
                    {
                        // Each mapping key must name a column of the procedure's result; an
                        // unknown key throws from the row indexer, and NULL or empty values are
                        // skipped.
                        valueTemp = ds.Tables[0].Rows[0][item.Key.ToString()];
                        if (valueTemp != null && valueTemp.ToString() != "")
                        {
                            sb = sb + ",\"" + item.Value.ToString() + "\": \"" + valueTemp.ToString() + "\"";
                        }
                    }
                }
                sb += "}]";
                Tracer.WriteLine("易联同步会员字符串：" + sb);
                // Sends the array to the ylmembbatchupload interface with the store's token and
                // secret; transport errors come back through error.
                result = o2ou8.GetResultFromBackByUE("2", TaldaVelInterFaceName.ylmembbatchupload, sb, taldaVelTokInfo.Fchraccesstoken, taldaVelTokInfo.FchrSecret, ref error);
                Tracer.WriteLine("易联同步会员返回字符串：" + result);
                // The JSON reply is turned into an XmlDocument; the reply is expected to have one
                // root property, which becomes DocumentElement with flag, errormsg and data as its
                // children.
                xmlDoc = JsonConvert.DeserializeXmlNode(result);
                if (xmlDoc != null)
                {
                    string rsFlag = xmlDoc.DocumentElement.SelectSingleNode("flag").InnerText;
                    // Any flag other than "1" copies errormsg into error and returns "", so no id
                    // is stored.
                    if (rsFlag != "1")
                    {
                        error = xmlDoc.DocumentElement.SelectSingleNode("errormsg").InnerText;
                        return "";
                    }
                    // On success the new member id is the text of data/mid.
                    fChrWechatID = xmlDoc.DocumentElement.SelectSingleNode("data").SelectSingleNode("mid").InnerText;
                }
            }
        }
        long wechatID;
        // The id is written only if it parses as a long, e.g. "12345" is stored as 12345 while
        // "abc" or "" leaves the table untouched.
        if (fChrWechatID != "" && long.TryParse(fChrWechatID, out wechatID))
        {
            // The "fintWechatID is null" condition keeps an id already stored; quotes in the
            // consumer id are doubled before it goes into the literal.
            strVipSql = "update vipconsumer set fintWechatID= " + fChrWechatID + "where fintWechatID is null and fchrVIPConsumerID='" + fchrvipconsumerid.Replace("'", "''") + "'";
            DatabaseUtility.ExecuteDataSet(strVipSql);
        }
        return fChrWechatID;
    }

    /// <summary>  
    /// 同步BS到U8系统  
    /// 获取积分Set 调用WebService传送数据到U8系统  将返回值写入回到DB
    /// </summary>  
    /// <param name="fchrStoreDefineID">StoreID</param>
    /// <param name="vipset" >vipSet</param>
    private void setU8VipRecord(string fchrStoreDefineID, DataSet vipset)
    {
        // A null set, a set with no tables, or an empty first table sends nothing and flags
        // nothing.
        if (vipset == null || vipset.Tables.Count == 0 || vipset.Tables[0].Rows.Count == 0)
        {
            return;
        }
        string strSql = "";
        //获取U8系统eaicode 写同步记录用
        string strSender = scUE.GetEAICode();
        // Without a sender code nothing is sent, and the records stay unexported for a later run.
        if (strSender == "")
        {
            return;
        }

        // 构建XML 获取单据
        XmlDocument xmlDoc = new XmlDocument();
        string RIDs = "";
        int count;
        // Builds a SQL IN list from every row's RID with quotes doubled, e.g. RIDs a and b'c give
        // ('a','b''c').
        for (count = 0; count < vipset.Tables[0].Rows.Count; count++)
        {
            if (count < vipset.Tables[0].Rows.Count - 1)
            {
                RIDs = RIDs + "'" + vipset.Tables[0].Rows[count]["RID"].ToString().Replace("'", "''") + "',";
            }
            else
            {
                RIDs = RIDs + "'" + vipset.Tables[0].Rows[count]["RID"].ToString().Replace("'", "''") + "'";

            }
        }
        RIDs = "(" + RIDs + ")";

        //将Dataset转换为XML 加入Dataset  
        string strDsXML = vipset.GetXml();
        xmlDoc.LoadXml(strDsXML);
        //Account：xml中的commoninfo中AccountID 

        string strXmlField = "  <?xml version='1.0' encoding='utf-8' ?>  <ufinterface roottag='vm_member' billtype='' docid='' receiver='u8' sender='" + strSender + "' proc='add' codeexchanged='N' exportneedexch='N' version='2.0' SynFrom='Retail'  SynFlag='1' SynArchive = 'vm_feedetail'  family='基础档案'> <vm_feedetail>";
        strXmlField += " <header>";
        // A proc='add' envelope for vm_feedetail whose header holds the column elements of the
        // dataset's first row element.
        strXmlField += xmlDoc.DocumentElement.ChildNodes[0].InnerXml;
        strXmlField += "</header>";
        strXmlField += "</vm_feedetail>";
        strXmlField += " </ufinterface>";

        O2OU8Handler o2ou8 = new O2OU8Handler();
        string error = "";
        string webservicelog = "";
        // The reply text is not used; only the error value set by the call decides the export flag
        // below.
        o2ou8.GetResultFromBack(strXmlField, ref error, ref webservicelog);
        if (error != null)
        {
            // One statement flags every RID collected above as exported.
            strSql = "update VIPPointRecord set fbitExport=1 where  fchrVIPPointRecordID in " + RIDs;
            DatabaseUtility.RunNonQuery(strSql);
        }
    }
    /// <summary>  
    /// 同步BS到U8系统  
    /// 获取积分Set 调用WebService传送数据到U8系统  将返回值写入回到DB
    /// </summary>  
    /// <param name="fchrStoreDefineID">StoreID</param>
    /// <param name="vipset" >vipSet</param>
    private static void setUEVipRecord(string fchrStoreDefineID, DataSet vipset)
    {
        // Static so it can be bound to VIPPointDelegate and run through BeginInvoke; nobody awaits
        // it, so problems are only logged and the method returns nothing.
        if (vipset == null || vipset.Tables.Count < 1 || vipset.Tables[0].Rows.Count < 1)
        {
            return;
        }
        string strSql = "",error="";
        // Token and secret come from GetUEAuth for the store; on failure the error is logged and
        // the records stay unexported.
        TaldaVelTokInfo taldaVelTokInfo=StoredCardHandlerUE.GetUEAuth("", "", fchrStoreDefineID,ref error);//查询更新身份信息与门店编码
        if (!string.IsNullOrEmpty(error))
        {
            Logger.WriteLine(error);
            return;
        }
        // 构建XML 获取单据
        XmlDocument xmlDoc = new XmlDocument();
        string RIDs = "";
        string result = "";
        int count;
        for (count = 0; count < vipset.Tables[0].Rows.Count; count++)
        {
            if (count < vipset.Tables[0].Rows.Count - 1)
            {
                // Here the ids come from the out_sys_key column, and they are matched against
                // fchrVIPPointRecordID when rows are flagged, e.g. keys x and y give ('x','y').
                RIDs = RIDs + "'" + vipset.Tables[0].Rows[count]["out_sys_key"].ToString().Replace("'", "''") + "',";
            }
            else
            {
                RIDs = RIDs + "'" + vipset.Tables[0].Rows[count]["out_sys_key"].ToString().Replace("'", "''") + "'";

            }
        }
        RIDs = "(" + RIDs + ")";

        //将Dataset转换为XML 加入Dataset  
        string strDsXML = vipset.GetXml();
        xmlDoc.LoadXml(strDsXML);
        // SerializeXmlNode on the first row element gives text like {"Table":{"a":"1"}}, with the
        // element name as the single property.
        string sb= JsonConvert.SerializeXmlNode(xmlDoc.DocumentElement.ChildNodes[0]);
        // Cuts 9 leading characters and the last one, turning {"Table":{"a":"1"}} into {"a":"1"};
        // this assumes the row element's name has exactly five characters, as Table does.
        sb= sb.Substring(9,sb.Length-10);
        O2OU8Handler o2ou8 = new O2OU8Handler();
        Tracer.WriteLine("易联在线更新会员积分字符串：" + sb);
        // Start time as seconds since midnight, e.g. 10:00:01 gives 36001.
        int timestart = DateTime.Now.Second + DateTime.Now.Minute*60 + DateTime.Now.Hour*3600;
        try
        {
            // A single object is wrapped as [{...}] because the batch interface takes an array;
            // text that already contains "[" anywhere is sent unchanged.
            if (sb.IndexOf("[") < 0)
            {
                sb = "[" + sb + "]";
            }
            result = o2ou8.GetResultFromBackByUE("2", TaldaVelInterFaceName.ylpointbatchupload, sb, taldaVelTokInfo.Fchraccesstoken, taldaVelTokInfo.FchrSecret, ref error);
            // An end time of 10:00:05 gives 36005, so timechange is 4, which exceeds 3 and adds
            // the ">3" tag to the trace line.
            int timeend = DateTime.Now.Second + DateTime.Now.Minute * 60 + DateTime.Now.Hour * 3600;
            int timechange = timeend-timestart;
            string gjfl="";
            if (timechange >3)
            {
                gjfl=">3   ";
            }
            if (error != "")
            {
                Logger.WriteLine("易联在线更新会员积分返回错误：" + error + "  " + sb);
            }
            Tracer.WriteLine("易联在线更新会员积分返回字符串： 共花费时间（"+timechange.ToString()+"）"+gjfl+ result);
            // Rows are flagged only when the call left error empty; otherwise they stay unexported
            // and the payload is logged with the error.
            if (string.IsNullOrEmpty(error))
            {
                strSql = "update VIPPointRecord set fbitExport=1 where  fchrVIPPointRecordID in " + RIDs;
                DatabaseUtility.RunNonQuery(strSql);
            }
        }
        catch (Exception ex)
        {
            // Exceptions from the call or the update are logged with the payload and not rethrown,
            // since no caller waits on this method.
            Logger.WriteLine("易联在线更新会员积分异常：" + ex.Message + "  " + sb);
        }

    }

    /// <summary>  
    /// 同步BS到U8系统  
    /// 获取积分Set 调用WebService传送数据到U8系统  将返回值写入回到DB
    /// </summary>  
    /// <param name="fchrStoreDefineID">StoreID</param>
    /// <param name="vipset" >vipSet</param>
    public string setUEVipRecord1(string fchrStoreDefineID, DataSet vipset)
    {
        // Same push as setUEVipRecord, but it returns "" on success or the error text, so
        // UpdateVipPointInfo can stop and report it.
        if (vipset == null || vipset.Tables.Count < 1 || vipset.Tables[0].Rows.Count < 1)
        {
            return "";
        }
        string strSql = "", error = "";
        // An auth failure is logged and "" is returned, so the caller treats it as success while
        // the records stay unexported.
        TaldaVelTokInfo taldaVelTokInfo=StoredCardHandlerUE.GetUEAuth("", "", fchrStoreDefineID,ref error);//查询更新身份信息与门店编码
        if (!string.IsNullOrEmpty(error))
        {
            Logger.WriteLine(error);
            return "";
        }
        // 构建XML 获取单据
        XmlDocument xmlDoc = new XmlDocument();
        string RIDs = "";
        string result = "";
        int count;
        for (count = 0; count < vipset.Tables[0].Rows.Count; count++)
        {
            if (count < vipset.Tables[0].Rows.Count - 1)
            {
                RIDs = RIDs + "'" + vipset.Tables[0].Rows[count]["out_sys_key"].ToString().Replace("'", "''") + "',";
            }
            else
            {
                RIDs = RIDs + "'" + vipset.Tables[0].Rows[count]["out_sys_key"].ToString().Replace("'", "''") + "'";

            }
        }
        RIDs = "(" + RIDs + ")";

        //将Dataset转换为XML 加入Dataset  
        string strDsXML = vipset.GetXml();
        xmlDoc.LoadXml(strDsXML);
        string sb = JsonConvert.SerializeXmlNode(xmlDoc.DocumentElement.ChildNodes[0]);
        // Strips the single-property wrapper in the same way: 9 characters in front, 1 at the end.
        sb = sb.Substring(9, sb.Length - 10);
        O2OU8Handler o2ou8 = new O2OU8Handler();
        Tracer.WriteLine("易联在线更新会员积分字符串：" + sb);
        int timestart = DateTime.Now.Second + DateTime.Now.Minute * 60 + DateTime.Now.Hour * 3600;
        try
        {
            if (sb.IndexOf("[") < 0)
            {
                sb = "[" + sb + "]";
            }
            result = o2ou8.GetResultFromBackByUE("2", TaldaVelInterFaceName.ylpointbatchupload, sb, taldaVelTokInfo.Fchraccesstoken, taldaVelTokInfo.FchrSecret, ref error);
            int timeend = DateTime.Now.Second + DateTime.Now.Minute * 60 + DateTime.Now.Hour * 3600;
            int timechange = timeend - timestart;
            string gjfl = "";
            if (timechange > 3)
            {
                gjfl = ">3   ";
            }
            // This trace is written before the error check, so the reply is logged even when the
            // push fails.
            Tracer.WriteLine("易联在线更新会员积分返回字符串： 共花费时间（" + timechange.ToString() + "）" + gjfl + result);
            if (error != "")
            {
                Logger.WriteLine("易联在线更新会员积分返回错误：" + error + "  " + sb);
                // Returning here skips the update, so the records stay unexported while the caller
                // gets the error text.
                return error;
            }
            if (string.IsNullOrEmpty(error))
            {
                strSql = "update VIPPointRecord set fbitExport=1 where  fchrVIPPointRecordID in " + RIDs;
                DatabaseUtility.RunNonQuery(strSql);
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine("易联在线更新会员积分异常：" + ex.Message + "  " + sb);
            // The exception message is returned as the error, so the caller reports it and ends
            // its loop.
            return ex.Message;
        }
        return "";

    }
    /// <summary>
    /// BS查询会员积分信息
    /// </summary>
    /// <param name="queryDecryptXml">查询条件解密XML</param>
    /// <returns></returns>
    private string GetVipPointInfo(string UEConnectType, string queryDecryptXml)
    {
        string fchrvipconsumerID;//客户guid
        string o = "";
        // GetQueryFieldValue pulls the consumer id from the decrypted query; an empty id skips all
        // queries and returns "".
        fchrvipconsumerID = GetQueryFieldValue(queryDecryptXml, "fchrVIPConsumerID");//获取会员ID 

        try
        {
            if (fchrvipconsumerID != "")
            {
                string vipIDSql = fchrvipconsumerID.Replace("'", "''");
                string strSql;
                // For connect type "2" the remote points are refreshed first, and only when the
                // consumer has a stored nonzero fintWechatID; if the lookup finds no row, the
                // indexer throws and the catch returns an error envelope.
                if (UEConnectType == "2")
                {
                    string fintWechatID = "0";
                    strSql = "select fchrBrandID,fchrDigStore,fintWechatID from vipconsumer where fchrVIPConsumerID='" + vipIDSql + "'";
                    DataSet dsvip = DatabaseUtility.ExecuteDataSet(strSql);
                    if (dsvip != null)
                    {
                        if (dsvip.Tables[0].Rows[0]["fintWechatID"] != System.DBNull.Value)
                        {
                            fintWechatID = dsvip.Tables[0].Rows[0]["fintWechatID"].ToString();
                        }
                        if (fintWechatID != "0")
                        {
                            string brandID = "";
                            if (dsvip.Tables[0].Rows[0]["fchrDigStore"] != System.DBNull.Value)
                            {
                                brandID = dsvip.Tables[0].Rows[0]["fchrDigStore"].ToString();
                            }
                            // fchrDigStore, or "" when NULL, is passed as the brand id, and the
                            // call runs before the balance query is built.
                            getnewyilianpiont(brandID, fchrvipconsumerID, fintWechatID);
                        }
                    }
                }
                // If the consumer row exists, the total is the sum of six running-total columns
                // with NULL counted as 0, e.g. 100 + -20 + -30 + 50 + -10 + 0 = 90; otherwise it
                // is summed from vipPointRecord by source.
                strSql = "if exists (select 1 from vipConsumer WITH(NOLOCK) where fchrVIPConsumerID='" + vipIDSql + "') begin select TOP 1 (ISNULL(flotInitialTotal, 0) + ISNULL(fintMinusTotal, 0) + ISNULL(fintPointPayTotal, 0) + ISNULL(finttotal, 0) + ISNULL(fintReturnTotal, 0) + ISNULL(fintInitTotal, 0)) AS fintTotals,flotInitialTotal,fintMinusTotal,fintPointPayTotal,fintTotal,fintReturnTotal,fintInitTotal from vipconsumer WITH(NOLOCK) where 1=1 ";
                strSql = strSql + " and fchrvipconsumerid='" + vipIDSql + "' end else begin ";
                strSql = strSql + "SELECT SUM(fintPoint) as fintTotals, ";
                strSql = strSql + "SUM(CASE fchrSource WHEN 'VIPPointAdjustDetail' THEN fintPoint ELSE 0 END) as flotInitialTotal, ";
                strSql = strSql + "SUM(CASE fchrSource WHEN 'VIPMinusRecordsDetail' THEN fintPoint ELSE 0 END) as fintMinusTotal, ";
                strSql = strSql + "SUM(CASE fchrSource WHEN 'VIPPointPay' THEN fintPoint ELSE 0 END) as fintPointPayTotal, ";
                // Sale records split on fbitNegative: 0 goes into fintTotal and 1 into
                // fintReturnTotal, so both branches return the same column set.
                strSql = strSql + "SUM(CASE WHEN fchrSource ='RetailVouch' AND fbitNegative =0 THEN fintPoint ELSE 0 END) as fintTotal, ";
                strSql = strSql + "SUM(CASE WHEN fchrSource ='RetailVouch' AND fbitNegative =1 THEN fintPoint ELSE 0 END) as fintReturnTotal, ";
                strSql = strSql + "SUM(CASE fchrSource WHEN 'VIPPointAdjustInit' THEN fintPoint ELSE 0 END) as fintInitTotal ";
                strSql = strSql + "FROM vipPointRecord WITH(NOLOCK)";
                strSql = strSql + " WHERE fchrSource in ('RetailVouch','VIPMinusRecordsDetail','VIPPointPay','VIPPointAdjustDetail','VIPPointAdjustInit') and fchrVIPConsumerID='" + vipIDSql + "'";
                strSql = strSql + " GROUP BY fchrvipConsumerID end";
                // The result is held in the shared dsStoredCard field and returned as
                // EncodeDataSet's text; a null dataset falls through and returns "".
                dsStoredCard = DatabaseUtility.ExecuteDataSet(strSql);
                if (dsStoredCard != null)
                {
                    o = NetworkUtility.EncodeDataSet(dsStoredCard);
                    return o;
                }
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            // Any failure is returned as the Error element with the message in Base64 UTF-8, the
            // same envelope used throughout this class.
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
        return o;
    }

    /// <summary>
    /// BS更新会员积分信息（促销及积分支付）
    /// </summary>
    /// <param name="queryDecryptXml">查询条件解密XML</param>
    /// <returns></returns>
    private string UpdateVipPointInfo(string UEConnectType, string queryDecryptXml)
    {
        // Parallel arrays indexed by Filter node position; slot i of each array describes the i-th
        // point record to save.
        string[] vipconsumerid;
        string[] fchrCardCode;
        string[] fchrVIPCardClassID;
        string[] storeDefineID;
        string[] storename;
        string[] fchrid;
        string[] billno;
        string[] fintPoint;
        string[] flotGatheringMoney;
        string[] fbitNegative;
        string[] supprotmoney;
        string[] fchrEmployee;
        string[] fdtmLastConsumeTime;
        string[] fchrDesc;
        string errmessage = "";
        //将XML解密结果转换成XML对象
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(queryDecryptXml);

        //取得节点一数据
        XmlNodeList nd = xmlDoc.GetElementsByTagName("Filter");
        int m_countNode = xmlDoc.GetElementsByTagName("Filter").Count;
        vipconsumerid = new string[m_countNode];
        fchrCardCode = new string[m_countNode];
        storeDefineID = new string[m_countNode];
        storename = new string[m_countNode];
        fchrid = new string[m_countNode];
        billno = new string[m_countNode];
        fintPoint = new string[m_countNode];
        flotGatheringMoney = new string[m_countNode];
        fbitNegative = new string[m_countNode];
        fdtmLastConsumeTime = new string[m_countNode];
        fchrVIPCardClassID = new string[m_countNode];
        fchrEmployee = new string[m_countNode];
        supprotmoney = new string[m_countNode];
        fchrDesc = new string[m_countNode];

        Int32 nodeCount = 0;
        // For each Filter node, each MyFilter child with a known Field gives its Value attribute;
        // a field that is absent leaves that slot null. This loop runs outside the try block, so
        // an exception here goes to the caller instead of becoming an envelope.
        foreach (XmlNode xnf in nd)
        {
            // 获取指定属性值（节点）==============================
            XmlNode sql1 = xnf.SelectSingleNode("MyFilter[@Field='fchrVIPConsumerID']");
            if (sql1 != null)
            {
                vipconsumerid[nodeCount] = sql1.Attributes["Value"].Value;
            }
            XmlNode sqlt2 = xnf.SelectSingleNode("MyFilter[@Field='fchrEmployee']");
            if (sqlt2 != null)
            {
                fchrEmployee[nodeCount] = sqlt2.Attributes["Value"].Value;
            }
            XmlNode sqlt1 = xnf.SelectSingleNode("MyFilter[@Field='fnarVIPCardCode']");
            if (sqlt1 != null)
            {
                fchrCardCode[nodeCount] = sqlt1.Attributes["Value"].Value;
            }
            XmlNode sq1l = xnf.SelectSingleNode("MyFilter[@Field='fchrVIPCardClassID']");
            if (sq1l != null)
            {
                fchrVIPCardClassID[nodeCount] = sq1l.Attributes["Value"].Value;
            }
            XmlNode sq1 = xnf.SelectSingleNode("MyFilter[@Field='fchrStoreDefineID']");
            if (sq1 != null)
            {
                storeDefineID[nodeCount] = sq1.Attributes["Value"].Value;
            }
            XmlNode sq2 = xnf.SelectSingleNode("MyFilter[@Field='fchrStoreName']");
            if (sq2 != null)
            {
                storename[nodeCount] = sq2.Attributes["Value"].Value;
            }
            XmlNode sq3 = xnf.SelectSingleNode("MyFilter[@Field='fchrID']");
            if (sq3 != null)
            {
                fchrid[nodeCount] = sq3.Attributes["Value"].Value;
            }
            XmlNode sq4 = xnf.SelectSingleNode("MyFilter[@Field='fchrCode']");
            if (sq4 != null)
            {
                billno[nodeCount] = sq4.Attributes["Value"].Value;
            }
            XmlNode squp1 = xnf.SelectSingleNode("MyFilter[@Field='flotGivePoint']");
            if (squp1 != null)
            {
                supprotmoney[nodeCount] = squp1.Attributes["Value"].Value;
            }
            XmlNode squpp1 = xnf.SelectSingleNode("MyFilter[@Field='fchrDesc']");
            if (squpp1 != null)
            {
                fchrDesc[nodeCount] = squpp1.Attributes["Value"].Value;
            }
            XmlNode sq5 = xnf.SelectSingleNode("MyFilter[@Field='fintPoint']");
            if (sq5 != null)
            {
                fintPoint[nodeCount] = sq5.Attributes["Value"].Value;
            }
            XmlNode sq6 = xnf.SelectSingleNode("MyFilter[@Field='flotGatheringMoney']");
            if (sq6 != null)
            {
                flotGatheringMoney[nodeCount] = sq6.Attributes["Value"].Value;
            }
            XmlNode sq7 = xnf.SelectSingleNode("MyFilter[@Field='fbitNegative']");
            if (sq7 != null)
            {
                // Normalizes the sign flag: "False" becomes "0", "True" becomes "1", and any other
                // text, such as "1", is kept as it is.
                if (sq7.Attributes["Value"].Value == "False")
                {
                    fbitNegative[nodeCount] = "0";
                }
                else if (sq7.Attributes["Value"].Value == "True")
                {
                    fbitNegative[nodeCount] = "1";
                }
                else
                {
                    fbitNegative[nodeCount] = sq7.Attributes["Value"].Value;
                }
            }
            XmlNode sq9 = xnf.SelectSingleNode("MyFilter[@Field='fdtmLastConsumeTime']");
            if (sq9 != null)
            {
                fdtmLastConsumeTime[nodeCount] = sq9.Attributes["Value"].Value;
            }

            nodeCount += 1;
        }

        try
        {
            // Only the first node is checked for consumer, store and bill id; with no Filter
            // nodes, reading index 0 throws and the catch returns that message in an envelope.
            if (string.IsNullOrEmpty(vipconsumerid[0]))
            {
                // Each check takes a localized message by key and falls back to a built-in text
                // when the lookup returns nothing.
                errmessage = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_IDISNULL");
                if (string.IsNullOrEmpty(errmessage))
                {
                    errmessage = "会员id为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errmessage)) + "</Error></WebSeriveResult>";
            }
            if (string.IsNullOrEmpty(storeDefineID[0]))
            {
                errmessage = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_STORTISNULL");
                if (string.IsNullOrEmpty(errmessage))
                {
                    errmessage = "门店id为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errmessage)) + "</Error></WebSeriveResult>";
            }
            if (string.IsNullOrEmpty(fchrid[0]))
            {
                errmessage = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_RETAILISNULL");
                if (string.IsNullOrEmpty(errmessage))
                {
                    errmessage = "单据id为空，操作失败！";
                }
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errmessage)) + "</Error></WebSeriveResult>";
            }
            //查最新积分
            string vipIDSql = vipconsumerid[0].Replace("'", "''");
            // Same two-branch balance query as GetVipPointInfo, but only fintTotals is returned,
            // and the fallback sums every vipPointRecord row of the consumer.
            string strSql = "if exists (select 1 from vipConsumer WITH(NOLOCK) where fchrVIPConsumerID='" + vipIDSql + "') begin select TOP 1 (ISNULL(flotInitialTotal, 0) + ISNULL(fintMinusTotal, 0) + ISNULL(fintPointPayTotal, 0) + ISNULL(finttotal, 0) + ISNULL(fintReturnTotal, 0) + ISNULL(fintInitTotal, 0)) AS fintTotals from vipconsumer WITH(NOLOCK) where 1=1 ";
            strSql = strSql + " and fchrvipconsumerid='" + vipIDSql + "' end else begin ";
            strSql = strSql + "SELECT SUM(fintPoint) as fintTotals ";
            strSql = strSql + "FROM vipPointRecord  WITH(NOLOCK)";
            strSql = strSql + " WHERE fchrVIPConsumerID='" + vipIDSql + "'";
            strSql = strSql + " GROUP BY fchrvipConsumerID end ";

            //查询到结果
            dsStoredCard = DatabaseUtility.ExecuteDataSet(strSql);
            if (dsStoredCard != null)
            {
                //判断是否有是自有卡积分
                bool isHaveCard = false;
                // The balance check runs only if any node has fbitNegative "1".
                for (int i = 0; i < m_countNode; i++)
                {
                    if (fbitNegative[i] == "1")
                    {
                        isHaveCard = true;
                        break;
                    }
                }
                //有自有卡消费，计算自有卡消费情况 先查是否提示
                if (isHaveCard)
                {
                    // New balance = current total + every node's points, e.g. total 50 with points
                    // -30 and -40 gives -20, which is below 0, so nothing is saved. A null slot
                    // converts to 0 and an empty one is set to "0".
                    decimal pointT = Convert.ToDecimal(0);
                    if (dsStoredCard.Tables[0].Rows.Count > 0)
                    {
                        pointT = Convert.ToDecimal(dsStoredCard.Tables[0].Rows[0]["fintTotals"]);
                    }
                    for (int i = 0; i < m_countNode; i++)
                    {
                        if (fintPoint[i] == "")
                        {
                            fintPoint[i] = "0";
                        }
                        pointT += Convert.ToDecimal(fintPoint[i]);
                    }
                    if (pointT < 0)
                    {
                        errmessage = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_CODEMIN");
                        if (string.IsNullOrEmpty(errmessage))
                        {
                            errmessage = "最新积分余额将小于0，禁止单据保存！";
                        }
                        return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errmessage)) + "</Error></WebSeriveResult>";
                    }
                }
            }


            //所有判断完毕，操作数据库
            for (int i = 0; i < m_countNode; i++)
            {
                // Missing card code, sign, amount and points get neutral defaults before the
                // procedure call; other missing fields go through as null values.
                if (string.IsNullOrEmpty(fchrCardCode[i]))
                {
                    fchrCardCode[i] = "";
                }
                if (string.IsNullOrEmpty(fbitNegative[i]))
                {
                    fbitNegative[i] = "0";
                }
                if (string.IsNullOrEmpty(flotGatheringMoney[i]))
                {
                    flotGatheringMoney[i] = "0";
                }
                if (string.IsNullOrEmpty(fintPoint[i]))
                {
                        fintPoint[i] = "0";
                }

                // A fresh parameter array for each node, because a SqlParameter cannot belong to
                // two commands at once; the order here must match the value assignments below.
                SqlParameter[] sqlparam = new SqlParameter[] { new SqlParameter("@fchrVIPConsumerID", SqlDbType.VarChar),
                    new SqlParameter("@fnarVIPCardCode", SqlDbType.VarChar),
                    new SqlParameter("@fchrStoreDefineID", SqlDbType.VarChar),
                    new SqlParameter("@fchrStoreName", SqlDbType.VarChar),
                    new SqlParameter("@fchrID", SqlDbType.VarChar),
                    new SqlParameter("@fchrCode", SqlDbType.VarChar),
                    new SqlParameter("@fintPoint", SqlDbType.Decimal),
                    new SqlParameter("@flotGatheringMoney", SqlDbType.Decimal),
                    new SqlParameter("@fbitNegative", SqlDbType.Int),
                    new SqlParameter("@fdtmLastConsumeTime", SqlDbType.VarChar),
                    new SqlParameter("@fchrVIPCardClassID", SqlDbType.VarChar),
                    new SqlParameter("@fchrTransactor", SqlDbType.VarChar),
                    new SqlParameter("@fchrUEConnectType", SqlDbType.VarChar),
                    new SqlParameter("@flotGivePoint", SqlDbType.VarChar),
                     new SqlParameter("@fchrDesc", SqlDbType.VarChar)};
                sqlparam[0].Value = vipconsumerid[i];
                sqlparam[1].Value = fchrCardCode[i];
                sqlparam[2].Value = storeDefineID[i];
                sqlparam[3].Value = storename[i];
                sqlparam[4].Value = fchrid[i];
                sqlparam[5].Value = billno[i];
                sqlparam[6].Value = fintPoint[i];
                sqlparam[7].Value = flotGatheringMoney[i];
                sqlparam[8].Value = fbitNegative[i];
                sqlparam[9].Value = fdtmLastConsumeTime[i];
                sqlparam[10].Value = fchrVIPCardClassID[i];
                sqlparam[11].Value = fchrEmployee[i];
                sqlparam[12].Value = UEConnectType;
                sqlparam[13].Value = supprotmoney[i];
                sqlparam[14].Value = fchrDesc[i];
                // The procedure saves one node and returns the records to push; the push methods
                // read their out_sys_key column.
                DataSet ds = DatabaseUtility.RunProcRDset("dt_RM_UpdateVIPConsumerPoint", sqlparam);
                if (UEConnectType == "2")
                {
                    if (fbitNegative[i] == "1")
                    {
                        //同步单据
                        errmessage = setUEVipRecord1(storeDefineID[i], ds);
                        if (errmessage != "")
                        {
                            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(errmessage)) + "</Error></WebSeriveResult>";
                        }

                    }
                    else
                    {
                        // Other records are pushed on a delegate's BeginInvoke without waiting;
                        // the reply does not depend on them, and their failures show only in the
                        // log.
                        VIPPointDelegate newThread = setUEVipRecord;
                        newThread.BeginInvoke(storeDefineID[i], ds, null, null);
                    }
                }
            }

            // An empty string tells the caller that every node was saved.
            return "";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }
}
