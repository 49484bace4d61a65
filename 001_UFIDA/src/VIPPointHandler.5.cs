/*
 * Imports member records and their point movements from XML into the back-office database, and
 * builds the member queries sent to the two back ends. InsertVipInfo writes one MemberAndTrade row
 * per online member node. InsertIntoVipCustomer first writes the vm_memberh1b1 members and records
 * each new member's id in a hashtable. It then uses that hashtable to turn vm_feedetail nodes into
 * VIPPointRecord rows and finishes by running two stored procedures. Every statement is built as
 * text, with each value passed through EscapeSqlValue. The remaining helpers look up existing
 * consumers, map type codes to document names, and build the XML or JSON query bodies that
 * getVipCustomerByU8 and getVipCustomerByUE send through O2OU8Handler.
 */
using System;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Xml;
using System.Xml.Serialization;
using UFIDA.Retail.Utility;
using System.Data;
using System.Security.Cryptography;
using System.Collections;
using System.Security;
using System.Text;


public partial class VIPPointHandler:WebServiceHandlerBase
{
    /// <summary>
    /// Walks the member nodes of an online query result and runs one INSERT into MemberAndTrade per
    /// node. The ref parameters come back holding the wechat id and consumer id of the last node
    /// that had a mid element. userDefKey comes back with the name of every custom column that was
    /// written, each followed by a comma. oidsHash receives a wechat id to consumer id entry for
    /// every member, so later steps can resolve ids.
    /// </summary>
    private void InsertVipInfo(XmlNodeList oidnodes,Hashtable oidsHash,ref string fchrVIPConsumerID,string fchrBrandid,ref string fintWechatID,string fchrMainID,ref string userDefKey)
    {
        XmlNode node;
        string sqlvipc = "";
        string fnarconsumername = "";
        string fdtmbirthday = "";
        string fnarmobilephone = "";
        string fnarphone = "";
        string fnaremail = "";
        string fdtmApplyTime = "";
        string fchrVIPCardClass = "";
        string fchrVIPCardClassName = "";
        string fdtmEnd = "";
        string fdtmStop = "";
        string fbitNoUsed = "";
        string fchrRecommend = "0";
        string fchrOpenID = "";
        string fnarsex = "";
        string fnarcertificatetype = "";
        string fnarcertificatecode = "";
        string fnaraddress = "";
        string fnarpostalcode = "";
        string fchrSource = "";
        string ccode = "";
        // With a null or empty node list no statement runs and all ref parameters keep the values
        // the caller passed in.
        if (oidnodes != null && oidnodes.Count > 0)
        {
            sqlvipc = "";
            foreach (XmlNode onenode in oidnodes)
            {
                // The statement text is cleared for each node, so every member is executed as its
                // own statement rather than as one batch.
                sqlvipc = "";
                node = onenode.SelectSingleNode("mid");
                if (node != null)
                {
                    fintWechatID = node.InnerText;
                    // A consumer already stored under this wechat id keeps its existing consumer
                    // id, so the new row points at that consumer. A fresh GUID is generated only
                    // when the lookup returns an empty string.
                    fchrVIPConsumerID = JustExistUEVIP(fintWechatID);
                    if (fchrVIPConsumerID == "")
                        fchrVIPConsumerID = Guid.NewGuid().ToString();

                }
                // out_code, phone, realname and create_time are read without a null check. A node
                // missing any of them throws NullReferenceException, which reaches the caller;
                // statements already executed for earlier nodes stay in the database.
                node = onenode.SelectSingleNode("out_code");
                ccode = node.InnerText;
                node = onenode.SelectSingleNode("phone");
                fnarphone = node.InnerText;
                // The same phone value is written as the mobile phone and also as
                // fnarconsumercode, the member code.
                fnarmobilephone = fnarphone;
                node = onenode.SelectSingleNode("realname");
                fnarconsumername = node.InnerText;
                node = onenode.SelectSingleNode("birthday");
                if (node != null)
                {
                    fdtmbirthday = node.InnerText;
                }
                // A birthday of "0" is treated as no birthday and becomes SQL null further down,
                // rather than an empty string.
                if (fdtmbirthday == "0") fdtmbirthday = "";
                node = onenode.SelectSingleNode("email");
                if (node != null)
                {
                    fnaremail = node.InnerText;

                }
                node = onenode.SelectSingleNode("create_time");
                fdtmApplyTime = node.InnerText;
                node = onenode.SelectSingleNode("level_code");
                if (node != null)
                {
                    fchrVIPCardClass = node.InnerText;
                }
                node = onenode.SelectSingleNode("level_name");
                if (node != null)
                {
                    fchrVIPCardClassName = node.InnerText;
                }
                node = onenode.SelectSingleNode("recommender");
                if (node != null)
                {
                    fchrRecommend = node.InnerText;
                }
                node = onenode.SelectSingleNode("is_stop");
                if (node != null)
                {
                    fbitNoUsed = node.InnerText;
                }
                node = onenode.SelectSingleNode("stop_time");
                if (node != null)
                {
                    fdtmStop = node.InnerText;
                }
                node = onenode.SelectSingleNode("open_id");
                if (node != null)
                {

                    fchrOpenID = node.InnerText;
                }
                node = onenode.SelectSingleNode("source_type_name");
                if (node != null)
                {

                    fchrSource = node.InnerText;
                }
                node = onenode.SelectSingleNode("recommender");
                if (node != null)
                {
                    fchrRecommend = node.InnerText;
                }
                // The first mapping seen for a wechat id wins. A repeated id in the same list does
                // not overwrite it and does not throw.
                if (!oidsHash.Contains(fintWechatID))
                {
                    oidsHash.Add(fintWechatID, fchrVIPConsumerID);
                }
                node = onenode.SelectSingleNode("sex");
                if (node != null)
                {
                    fnarsex = node.InnerText;
                    fnarsex = chageSex(fnarsex);
                }
                node = onenode.SelectSingleNode("identity_type");
                if (node != null)
                {
                    fnarcertificatetype = node.InnerText;
                    fnarcertificatetype = chageIdentityType(fnarcertificatetype);
                }
                node = onenode.SelectSingleNode("identity_num");
                if (node != null)
                {
                    fnarcertificatecode = node.InnerText;
                }
                node = onenode.SelectSingleNode("address");
                if (node != null)
                {
                    fnaraddress = node.InnerText;
                }
                node = onenode.SelectSingleNode("zipcode");
                if (node != null)
                {
                    fnarpostalcode = node.InnerText;
                }

                // The fixed column list here must match, position by position, the value list
                // built below. For example, fintWechatID fills both of the first two columns, the
                // phone fills fnarconsumercode, fchrRecommend fills fchrElectVipID and out_code
                // fills fchrStorecode.
                sqlvipc += "   \r\n                        INSERT INTO [" + DatabaseUtility.GetBackDataBaseName() + "].[dbo].[MemberAndTrade]\r\n                       ([fintWechatID],fintU8vipConsumerID\r\n                       ,[fchrvipconsumerid],[fnarconsumercode],[fnarconsumername] \r\n                       ,[fdtmbirthday]\r\n                       ,[fnarmobilephone],[fnaremail]\r\n                       ,[fdtmApplyTime],[fchrVIPCardClass] ,[fchrVIPCardClassName],\r\n                       [fdtmEnd],[fdtmStop] ,[fbitNoUsed],[fchrOpenID],fchrElectVipID,[fchrBrand]\r\n                       ,[fchrBrandName],fchrMainID,fnarsex,fnarcertificatetype,fnarcertificatecode,fnaraddress,fnarpostalcode,fchrSource,fchrStorecode";

                // The hashtable keys are used as column names: they are appended to the column
                // list and checked against names like fchrvipcusdefine25. The values are the
                // element names read from the member node.
                Hashtable userDefhas = getUserDefChange();
                string defsql = "";
                string defvalue = "";
                if (userDefhas != null)
                {
                    foreach (DictionaryEntry de in userDefhas)
                    {
                        node = onenode.SelectSingleNode(de.Value.ToString());
                        if (node != null && node.InnerText != "")
                        {
                            defvalue = node.InnerText;
                            // When the check returns null or an empty string, the column is left
                            // out of the column list as well as the value list, so both lists stay
                            // aligned.
                            defvalue = VIPCusDefineForMatCheck(de.Key.ToString(), defvalue);
                            if (!string.IsNullOrEmpty(defvalue))
                            {
                                // userDefKey accumulates across every node. A custom column filled
                                // for several members therefore appears once per member.
                                userDefKey = userDefKey+ de.Key.ToString() +",";
                                sqlvipc = sqlvipc + "," + de.Key.ToString();
                                defsql = defsql + ",'" + EscapeSqlValue(defvalue) + "' ";
                            }
                        }


                    }
                }
                sqlvipc +=  ") ";
                sqlvipc +=  "select  '"+EscapeSqlValue(fintWechatID)+"','"+EscapeSqlValue(fintWechatID)+"','"
                            + EscapeSqlValue(fchrVIPConsumerID) + "','" + EscapeSqlValue(fnarphone) +"','" + EscapeSqlValue(fnarconsumername) + "',";
                // A missing birthday is written as an unquoted SQL null; every other scalar value
                // is quoted.
                if (fdtmbirthday == "")
                    sqlvipc += "null";
                else
                    sqlvipc += "'" + EscapeSqlValue(fdtmbirthday) + "'";
                sqlvipc += ",'" + EscapeSqlValue(fnarphone) + "','" + EscapeSqlValue(fnaremail) + "','" + EscapeSqlValue(fdtmApplyTime)
                            + "','" + EscapeSqlValue(fchrVIPCardClass) + "','" + EscapeSqlValue(fchrVIPCardClassName) + "'";
                // fchrBrandCode and fchrBrandname are left unquoted on purpose: they are columns
                // of the Brand row that the SELECT reads, not literals.
                sqlvipc += ",'" + EscapeSqlValue(fdtmEnd) + "','" + EscapeSqlValue(fdtmStop) + "','" + EscapeSqlValue(fbitNoUsed) + "','" + EscapeSqlValue(fchrOpenID)
                    + "','" + EscapeSqlValue(fchrRecommend) + "',fchrBrandCode,fchrBrandname ,'" + EscapeSqlValue(fchrMainID) + "','"+EscapeSqlValue(fnarsex) +"','"+EscapeSqlValue(fnarcertificatetype)+"','"
                    + EscapeSqlValue(fnarcertificatecode) +"','"+EscapeSqlValue(fnaraddress)+"','"+EscapeSqlValue(fnarpostalcode)+"','"+EscapeSqlValue(fchrSource)+"','"+EscapeSqlValue(ccode)+"'";
                // Because the insert is INSERT ... SELECT from Brand, a brand id that matches no
                // Brand row inserts nothing and raises no error. A brand id that matches several
                // rows inserts one member row for each of them.
                sqlvipc += defsql + "from Brand with(nolock) where fchrBrandID='" + EscapeSqlValue(fchrBrandid) + "'";
                sqlvipc += "   ";
                if (sqlvipc != "")
                {
                    // ExecuteScalar is used only to run the statement; its result is ignored.
                    DatabaseUtility.ExecuteScalar(sqlvipc);
                }

            }

        }


    }

    /// <summary>
    /// Checks a custom-field value against the type implied by its column name and may shorten it.
    /// It returns null when a conversion throws, and the caller then skips the column. Example: for
    /// column fchrvipcusdefine19 and a 450-character value, the prefix length is 16, the suffix
    /// "19" gives 19, and the value is cut to 400 characters.
    /// </summary>
    private string VIPCusDefineForMatCheck(string cusDName,string value)
    {
        // An empty value returns an empty string straight away, which the caller also treats as
        // "skip this column".
        if ("" == value)
        {
            return "";
        }
        int len = value.Length;
        try
        {
            // Columns 25 and 26 are only test-parsed as dates, and the parse result is discarded.
            // The original text is what gets returned and stored.
            if (cusDName.ToLower() == "fchrvipcusdefine25" || cusDName.ToLower() == "fchrvipcusdefine26")
            {
                Convert.ToDateTime(value);
            }
            else if (cusDName.ToLower() == "fchrvipcusdefine23" || cusDName.ToLower() == "fchrvipcusdefine24")
            {
                Convert.ToDecimal(value);
            }
            else if (cusDName.ToLower() == "fchrvipcusdefine21" || cusDName.ToLower() == "fchrvipcusdefine22")
            {
                // Decimals are cut at the point before the integer check: "12.7" becomes "12" and
                // is returned that way. A value such as ".5" has its point at index 0, so it is
                // not cut; the conversion then throws and null is returned.
                if (value.IndexOf(".") > 0)
                {
                    value = value.Substring(0, value.IndexOf("."));
                }
                // A value outside the Int32 range makes this conversion throw, which also leads to
                // a null return.
                Convert.ToInt32(value);
            }
            else if (len > 200)
            {
                // Length limits are applied only to values over 200 characters, and only for
                // columns other than 21 to 26. The number after the fixed prefix selects the
                // limit. A suffix that is not numeric makes Convert.ToInt32 throw, which also
                // yields null.
                int prelength = "fchrvipcusdefine".Length;
                int sublen = cusDName.Length - prelength;

                if (sublen > 0)
                {
                    cusDName = cusDName.Substring(prelength, sublen);
                    sublen = Convert.ToInt32(cusDName);
                    // Columns 15 to 18 allow up to 240 characters. For example, a 230-character
                    // value for column 16 is returned unchanged, and a 300-character one is cut to
                    // 240.
                    if (15 <= sublen && sublen <= 18)
                    {
                        if (len > 240)
                        {
                            value = value.Substring(0, 240);
                        }
                    }
                    else if (19 == sublen || sublen == 20)
                    {
                        if (len > 400)
                        {
                            value = value.Substring(0, 400);
                        }
                    }
                    else if (sublen > 57)
                    {
                        if (len > 1000)
                        {
                            value = value.Substring(0, 1000);
                        }
                    }
                    else
                    {
                        value = value.Substring(0, 200);
                    }
                }
            }
            
        }
        catch (Exception error)
        {
            // The log line records the column, the value and the exception message. The null
            // return then makes the caller skip this column only, while the rest of the member is
            // still inserted.
            Logger.WriteLine("易联直连在线获取VIP信息格式报错！自定义项：" + cusDName + " 值：" + value + " 错误提示" + error.Message);
            return null;
        }
        return value;
    }

    /// <summary>
    /// Imports members and their point details from two XML texts, then runs the consumer sync and
    /// point procedures. Point rows are written only for members inserted by this same call,
    /// because their ids are resolved through oidsHash. Either XML text may be empty, which skips
    /// that part. The method returns true on every path that does not throw.
    /// </summary>
    private bool InsertIntoVipCustomer(string insertXML,string insertXMLDetail)
    {
        string sqlc = "";
        XmlDocument xmld = new XmlDocument();
        // With no resolver, loading the XML does not fetch external DTDs or entities.
        xmld.XmlResolver = null;
        Hashtable oidsHash = new Hashtable();
        XmlNodeList oidnodes;
        XmlNode node;
        string fchrVIPConsumerID = "";
        string No = "";
        if (insertXML != "")
        {
           xmld.LoadXml(insertXML);
             // Members are expected under ufinterface/vm_memberh1b1. Any other root leaves the
             // node list empty, so no member is inserted.
             oidnodes = xmld.SelectNodes("ufinterface/vm_memberh1b1");
             if (oidnodes != null && oidnodes.Count > 0)
             {
                 sqlc = "";
                 string wxMId = ""; // 微信会员ID
                 string oId = ""; // oid
                 string ccode = "";
                 string cname = "";
                 string csex = "";
                 string dbirthdate = "";
                 string cvalidcardtype = "";
                 string cvalidcardnum = "";
                 string cphone = "";
                 string cmobilephone = "";
                 string cemail = "";
                 string caddress = "";
                 string czip = "";
                 string ddate = "";
                 string cgradecode = "";
                 string cgradename = "";
                 string cbrandcode = "";
                 string cbrandname = "";
                 string dbuydate = "";
                 string dretailvipexpirationdate = "";
                 string dretailvipenddate = "";
                 string bstop = "";
                 string cwechat = "";
                 string cmicromessage = "";
                 string orecommendid = "0";
                 string source = "";
                 string drecommenddate = "";
                 string retailguid = "";
                 foreach (XmlNode onenode in oidnodes)
                 {
                     node = onenode.SelectSingleNode("retailguid");
                     // A member that already carries a retailguid makes the method return true at
                     // once. Statements built for earlier members in this loop are not executed,
                     // and the detail XML and both procedures are skipped.
                     if (node != null && node.InnerText != "")
                     {
                         retailguid = node.InnerText;
                         return true;
                     }
                     // Unlike InsertVipInfo, a new GUID is generated for every member here; no
                     // existing consumer id is looked up.
                     fchrVIPConsumerID = Guid.NewGuid().ToString();
                     node = onenode.SelectSingleNode("oid");//oid 线下ID
                     if (node != null)
                     {
                         oId = node.InnerText;
                         // If a consumer with this oid already exists, the method likewise returns
                         // true straight away and nothing from this call is written.
                         if (JustExistU8VIP(oId))
                         {
                             return true;  
                         }
                     }
                     // The elements from wechatmemberid through cmicromessage are required. A
                     // missing one throws NullReferenceException before any statement for this
                     // batch has run.
                     node = onenode.SelectSingleNode("wechatmemberid"); // wechatmemberid
                     wxMId = node.InnerText;
                     node = onenode.SelectSingleNode("ccode"); // 会员编号
                     ccode = node.InnerText;
                     node = onenode.SelectSingleNode("cname"); // 姓名 
                     cname = node.InnerText;
                     node = onenode.SelectSingleNode("csex"); // 性别 
                     csex = node.InnerText;
                     // A sex code of "9" is replaced by the text 未知 before it is stored; any other
                     // code is stored as it arrives.
                     if (csex == "9") csex = "未知";
                     node = onenode.SelectSingleNode("dbirthdate"); // 生日 yyyy-MM-dd 10位
                     dbirthdate = node.InnerText;
                     node = onenode.SelectSingleNode("cvalidcard"); // 证件类型 1:身份证 2:驾驶证 3:护照 
                     cvalidcardtype = node.InnerText;
                     node = onenode.SelectSingleNode("cvalidcardnum"); // 证件编号
                     cvalidcardnum = node.InnerText;
                     node = onenode.SelectSingleNode("cphone"); // 固话
                     cphone = node.InnerText;
                     node = onenode.SelectSingleNode("cmobilephone"); // 手机号码
                     cmobilephone = node.InnerText;
                     node = onenode.SelectSingleNode("cemail"); // 邮箱
                     cemail = node.InnerText;
                     node = onenode.SelectSingleNode("caddress"); // 地址
                     caddress = node.InnerText;
                     node = onenode.SelectSingleNode("czip"); // 邮编
                     czip = node.InnerText;
                     node = onenode.SelectSingleNode("ddate"); // 办理日期 
                     ddate = node.InnerText;
                     node = onenode.SelectSingleNode("cgradecode"); // 会员等级编码 
                     cgradecode = node.InnerText;
                     node = onenode.SelectSingleNode("cgradename"); //会员等级名称
                     cgradename = node.InnerText;
                     node = onenode.SelectSingleNode("cbrandcode"); //品牌编码
                     cbrandcode = node.InnerText;
                     node = onenode.SelectSingleNode("cbrandname"); // 品牌名称
                     cbrandname = node.InnerText;
                     node = onenode.SelectSingleNode("dbuydate"); // 办理等级日期
                     dbuydate = node.InnerText;
                     node = onenode.SelectSingleNode("dretailvipexpirationdate");
                     dretailvipexpirationdate = node.InnerText;
                     node = onenode.SelectSingleNode("dretailvipenddate"); // 会员失效日期
                     dretailvipenddate = node.InnerText;
                     node = onenode.SelectSingleNode("bstop"); // 会员停用标志 0:启用,1:停用
                     bstop = node.InnerText;
                     node = onenode.SelectSingleNode("cwechat"); // 微信公众平台标识
                     cwechat = node.InnerText;
                     node = onenode.SelectSingleNode("cmicromessage"); // 微信帐号
                     cmicromessage = node.InnerText;
                     node = onenode.SelectSingleNode("orecommendid"); // 推荐人ID
                     if (node != null)
                     {
                         orecommendid = node.InnerText;
                     }
                     node = onenode.SelectSingleNode("source"); // 会员来源，0:线下注册未上送至微信会员平台,1:线下注册且上送
                     if (node != null)
                     {
                         source = node.InnerText;
                     }
                     node = onenode.SelectSingleNode("drecommenddate"); // 推荐时间
                     if (node != null)
                     {
                         drecommenddate = node.InnerText;
                     }
                    
                     // With no recommend date, the application date is used so that fdtmElectCount
                     // is still filled.
                     if(string.IsNullOrEmpty(drecommenddate))
                     {
                         drecommenddate = ddate; // 办理日期
                     }
                     // The oid to consumer id entry is what lets the detail section below attach
                     // point rows to this member.
                     if (!oidsHash.Contains(oId))
                     {
                         oidsHash.Add(oId, fchrVIPConsumerID);
                     }
                   
                     // Statements for all members are appended to a single text and run together
                     // after the loop. The SELECT has no FROM, so each statement inserts exactly
                     // one row. Value order follows this column list; for example, dbuydate fills
                     // fdtmLastConsumeTime and cwechat fills fchrOpenID.
                     sqlc += "  \r\n                        INSERT INTO [" + DatabaseUtility.GetBackDataBaseName() + "].[dbo].[MemberAndTrade]\r\n                       ([fintU8VIPConsumerID] ,[fintWechatID]\r\n                       ,[fchrvipconsumerid],[fnarconsumercode],[fnarconsumername] ,[fnarsex]\r\n                       ,[fdtmbirthday],[fnarcertificatetype],[fnarcertificatecode],[fnarphone]\r\n                       ,[fnarmobilephone],[fnaremail],[fnaraddress],[fnarpostalcode]\r\n                       ,[fdtmApplyTime],[fchrVIPCardClass] ,[fchrVIPCardClassName],[fchrBrand]\r\n                       ,[fchrBrandName],[fdtmLastConsumeTime],[fdtmEnd],[fdtmStop] ,[fbitNoUsed],[fchrOpenID],fchrWXCode,fchrElectVipID,fdtmElectCount,fchrSource";
                     sqlc += ") ";
                     sqlc += "select  '" + EscapeSqlValue(oId) + "','" + EscapeSqlValue(wxMId) + "','"
                                  + EscapeSqlValue(fchrVIPConsumerID) + "','" + EscapeSqlValue(ccode) + "','" + EscapeSqlValue(cname) + "','" + EscapeSqlValue(csex) + "',"
                                  + "'" + EscapeSqlValue(dbirthdate) + "','" + EscapeSqlValue(cvalidcardtype) + "','" + EscapeSqlValue(cvalidcardnum) + "','" + EscapeSqlValue(cphone) + "'"
                                  + ",'" + EscapeSqlValue(cmobilephone) + "','" + EscapeSqlValue(cemail) + "','" + EscapeSqlValue(caddress) + "','" + EscapeSqlValue(czip) + "'"
                                  + ",'" + EscapeSqlValue(ddate) + "','" + EscapeSqlValue(cgradecode) + "','" + EscapeSqlValue(cgradename) + "','" + EscapeSqlValue(cbrandcode) + "'"
                                  + ",'" + EscapeSqlValue(cbrandname) + "','" + EscapeSqlValue(dbuydate) + "','" + EscapeSqlValue(dretailvipexpirationdate) + "','" + EscapeSqlValue(dretailvipenddate) + "'"
                                  + ",'" + EscapeSqlValue(bstop) + "','" + EscapeSqlValue(cwechat) + "','" + EscapeSqlValue(cmicromessage) + "','" + EscapeSqlValue(orecommendid) + "','"+ EscapeSqlValue(drecommenddate) + "','" + EscapeSqlValue(source) + "'   ";
                     sqlc += "   ";
                     

                 }
                 if (sqlc != "")
                 {
                     DatabaseUtility.ExecuteScalar(sqlc);
                 }
             }
            
        }
        if (insertXMLDetail != "")
        {
            xmld.LoadXml(insertXMLDetail);
            // If the detail response contains a WebSeriveResult/Error node, no point rows are
            // written, but the procedures below still run.
            oidnodes = xmld.SelectNodes("WebSeriveResult/Error");
            if (oidnodes == null || oidnodes.Count==0)
            {
                oidnodes = xmld.SelectNodes("ufinterface/vm_feedetail");

                if (oidnodes != null && oidnodes.Count > 0)
                {
                    string csourcecode = ""; //积分业务类型
                    string dcalculatedate = "";//业务日期
                    string dfeeeffectiveperiodto = ""; // 积分失效日期
                    string fmemberfee = "";  //积分
                    string fmoney = ""; //
                    string backnumber = ""; // oid
                    string iStopAddUp = "0";
                    string Relatedinvoicetypename = "";
                    sqlc = "";
                    // The batch number joins year, month, day, minute, second and millisecond
                    // without padding. It tags every point row of this call so that
                    // s_U8RM_VIPPoint can find them.
                    No = DateTime.Now.Year.ToString() + DateTime.Now.Month.ToString() + DateTime.Now.Day.ToString() + DateTime.Now.Minute.ToString() +
                                    DateTime.Now.Second.ToString() + DateTime.Now.Millisecond.ToString();
                    foreach (XmlNode onenode in oidnodes)
                    {
                        // The consumer id and the negative flag are reset for every detail, so a
                        // detail whose member is not in oidsHash is not written under the previous
                        // member's id.
                        fchrVIPConsumerID = "";
                        iStopAddUp = "0";
                        node = onenode.SelectSingleNode("omemberid");
                        if (node != null)
                        {
                            backnumber = node.InnerText;// 住键id
                        }
                        node = onenode.SelectSingleNode("csourcecode");
                        if (node != null)
                        {
                            csourcecode = node.InnerText;
                        }
                        node = onenode.SelectSingleNode("dcalculatedate");
                        if (node != null)
                        {
                            dcalculatedate = node.InnerText;
                        }
                        node = onenode.SelectSingleNode("dfeeeffectiveperiodto");
                        if (node != null)
                        {
                            dfeeeffectiveperiodto = node.InnerText;
                        }

                        // fmemberfee, fmoney, cfeesource and ofeedetailid are required. A missing
                        // one throws before the batch is executed.
                        node = onenode.SelectSingleNode("fmemberfee");
                        fmemberfee = node.InnerText;
                        node = onenode.SelectSingleNode("fmoney");
                        fmoney = node.InnerText;
                        node = onenode.SelectSingleNode("cfeesource");
                        Relatedinvoicetypename = node.InnerText;
                        node = onenode.SelectSingleNode("ofeedetailid");
                       
                        string ofeedetailid = node.InnerText;
                        // Fee source "3" marks the point row as negative (fbitNegative = 1); every
                        // other source leaves it at 0.
                        if (Relatedinvoicetypename == "3")
                        {
                            iStopAddUp = "1";
                        }
                        
                         // oidsHash only holds members inserted earlier in this call. Details for
                         // members that already existed, or that came from another call, find no
                         // entry and are skipped.
                         if (oidsHash[backnumber] != null)
                         {
                             fchrVIPConsumerID = oidsHash[backnumber].ToString();
                         }

                         // Fee source "104" is never written as a point row.
                         if (fchrVIPConsumerID != null && fchrVIPConsumerID != "" && Relatedinvoicetypename != "104")
                         {
                             sqlc += "  insert Into dbo.VIPPointRecord \r\n\t                                    (fchrVIPPointRecordID,fchrVIPConsumerID,fchrCode,\r\n\t                                    fintPoint,flotMoney,fdtmLastModifyTime,fchrSource,fchrDesc,fchrRandNo,fdtmDate,fbitNegative,\r\n\t                                    fdtmAddTime,fintCalc1,fdtmValidDate,fbitU8Upload,fintU8VIPConsumerID,fintU8VIPPointID)";
                             // changtext turns the fee source into the document type stored in
                             // fchrSource. The fee source text is passed through unescaped, and an
                             // unknown code stores an empty string.
                             sqlc += "select  NEWID(),'" + EscapeSqlValue(fchrVIPConsumerID) + "','" + EscapeSqlValue(csourcecode) + "','"
                                     + EscapeSqlValue(fmemberfee) + "','" + EscapeSqlValue(fmoney) + "',GETDATE(),'" + changtext(Relatedinvoicetypename) + "','U8在线获取',";
                             sqlc += " '" + No + "','" + EscapeSqlValue(dcalculatedate) + "'," + iStopAddUp + ", GETDATE(),0,'" + EscapeSqlValue(dfeeeffectiveperiodto) + "',1,'"+EscapeSqlValue(backnumber)+"','" + EscapeSqlValue(ofeedetailid) + "'  \r\n                                      ";
                         }

                    }
                    if (sqlc != "")
                    {
                        // The whole batch of inserts runs only if no VIPPointRecord row exists yet
                        // for the omemberid of the last detail read. It is a single check for all
                        // details, not one per detail.
                        sqlc = "  if not exists(select 1 from VIPPointRecord with(nolock) where fintU8VIPConsumerID='"+EscapeSqlValue(backnumber)+"' )  \r\n                        begin " + sqlc + "\r\n                        end  \r\n                        ";
                        DatabaseUtility.ExecuteScalar(sqlc);

                    }
                }
            }
        }
        // The sync procedure runs on every path that reaches this point, even when both XML texts
        // were empty.
        DatabaseUtility.RunProc("s_U8RM_SynchoU8VIPConsumer", null);
        // The batch number is only set when vm_feedetail nodes were found. The point procedure
        // then runs for that batch, even if no row was actually inserted.
        if (No != "")
        {
            SqlParameter[] parameters = {
                      new SqlParameter("@fchrRandNo", SqlDbType.VarChar)
                   
                   };
            parameters[0].Value = No;
            DatabaseUtility.RunProc("s_U8RM_VIPPoint", parameters);

        }
        return true;
    }

    /// <summary>
    /// Doubles every single quote so the value can sit inside a '...' SQL literal; for example,
    /// O'Neil becomes O''Neil. A null input returns null, which C# string concatenation turns into
    /// an empty literal.
    /// </summary>
    private static string EscapeSqlValue(string value)
    {
        if (value == null)
        {
            return null;
        }
        return value.Replace("'", "''");
    }

    /// <summary>
    /// Escapes backslashes, double quotes and control characters so the value can sit inside a
    /// double-quoted JSON string. All other characters pass through unchanged. A null input returns
    /// null.
    /// </summary>
    private static string EscapeJsonValue(string value)
    {
        if (value == null)
        {
            return null;
        }
        StringBuilder sb = new StringBuilder(value.Length);
        foreach (char c in value)
        {
            switch (c)
            {
                case '\\':
                    sb.Append("\\\\");
                    break;
                case '"':
                    sb.Append("\\\"");
                    break;
                default:
                    if (c < ' ')
                        sb.Append("\\u").Append(((int)c).ToString("x4"));
                    else
                        sb.Append(c);
                    break;
            }
        }
        return sb.ToString();
    }

    /// <summary>
    /// Resolves an external id, matched against either the U8 id or the wechat id column, to the
    /// local consumer id of the first matching row. If the input is empty, no row matches or the
    /// query throws, the input is returned unchanged.
    /// </summary>
    public string  getRetailVIPConsumerID(string fchrVIPConsumerID)
    {
        string vipConsumerID = fchrVIPConsumerID;
        if (vipConsumerID != "")
        {
            try
            {
                string sqlQryID = string.Format(@"select fchrvipconsumerid from VipConsumer  where  fintU8VIPConsumerID='{0}' OR  fintWechatID='{0}' ", EscapeSqlValue(fchrVIPConsumerID));
                DataSet ds = DatabaseUtility.ExecuteDataSet(sqlQryID);
                if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
                {
                    return ds.Tables[0].Rows[0]["fchrvipconsumerid"].ToString();
                }
            }
            catch (Exception)
            {
            }
        }
        return vipConsumerID;
    }
    /// <summary>
    /// Returns true when at least one vipconsumer row has this U8 consumer id.
    /// </summary>
    public bool JustExistU8VIP(string fintU8VIPConsumerID)
    {
        string sql = string.Format("select fintU8VIPConsumerID from vipconsumer  with(nolock)   where fintU8VIPConsumerID ='{0}'", EscapeSqlValue(fintU8VIPConsumerID));
        DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            return true;
        }
        return false;
    }

    /// <summary>
    /// Returns the consumer id of the first vipconsumer row with this wechat id, or an empty string
    /// when there is none. InsertVipInfo treats the empty string as "create a new consumer".
    /// </summary>
    public string JustExistUEVIP(string fintWechatID)
    {
        string sql = string.Format("select fintWechatID,fchrVipConsumerID from vipconsumer  with(nolock)   where fintWechatID ='{0}'", EscapeSqlValue(fintWechatID));
        DataSet ds = DatabaseUtility.ExecuteDataSet(sql);
        if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
        {
            return ds.Tables[0].Rows[0]["fchrVipConsumerID"].ToString();
        }
        return "";
    }

    /// <summary>
    /// Maps a U8 fee source code to the document type stored in VIPPointRecord. Codes 2, 3 and 4
    /// share one type, as do 6 and 7. Any other code, including 5 and 104, maps to an empty string.
    /// </summary>
    private string changtext(string inputstr)
    {
        switch (inputstr)
        {

            case "1":
                return "VIPPointAdjustInit";
            case "2":
                return "RetailVouch";
            case "3":
                return "RetailVouch";
            case "4":
                return "RetailVouch";
            case "6":
                return "VIPPointAdjustDetail";
            case "7":
                return "VIPPointAdjustDetail";
            default:
                return "";

        }

    }
    /// <summary>
    /// Maps an online-platform fee type to a document type. Text that is not an integer counts as
    /// 0, and 0 and all unlisted codes fall through to VIPPointAdjustDetail. For example, "51"
    /// gives VIPPointPay and "abc" gives VIPPointAdjustDetail.
    /// </summary>
    private string changUEtext(string inputstr)
    {
        int i =0;
        if (inputstr != "")
        {
            try
            {
               i= Convert.ToInt32(inputstr);
            }
            catch
            {
            }
        }
        if (i == 1 || i == 2 || i == 3 || i == 4 || i == 6 || i == 7 || i == 8 || i == 9 || i == 10 || i == 11 || i == 12 || i == 13 || i == 14 || i == 15 || i == 20 || i == 21 || i == 50 || i == 53 || i == 100 || i == 105 || i == 106)
        {
            return "VIPPointAdjustDetail";
        }
        if (i == 5 || i== 16 || i ==17 || i == 102 || i == 103)
        {
            return "RetailVouch";
        }
        if(i== 200 || i == 999 || i == 101)
        {
            return "VIPPointAdjustInit";
        }
        if (i == 51)
        {
            return "VIPPointPay";
        }
        return "VIPPointAdjustDetail";
    }

    /// <summary>
    /// Returns the point value as text and forces it negative for fee type 100; for example,
    /// ("100", "25") gives "-25", and ("100", "-25") stays "-25". An empty type returns "0"
    /// whatever the value. If the value fails to parse, i2 stays 0 and the result is "0".
    /// </summary>
    private string changUEPointValue(string inputstr, string inputvaule)
    {
        int i = 0; int i2 = 0;
        if (inputstr != "")
        {
            try
            {
                i = Convert.ToInt32(inputstr);
                i2 = Convert.ToInt32(inputvaule);
            }
            catch
            {
            }
        }
        if (i == 100)
        {
            if (i2 > 0)
            {
                i2 = -1 * i2;
            }
            return i2.ToString();
        }
        return i2.ToString();
    }

    /// <summary>
    /// Sends the query through O2OU8Handler. A non-empty success-flag text is returned first, then
    /// a non-empty error text, and only if both are empty the result XML. Callers therefore receive
    /// one string that may be any of the three.
    /// </summary>
    private string getVipCustomerByU8(string quryXML)
    {
        O2OU8Handler o2U8Handler = new O2OU8Handler();
        string issucess = "";
        string error = "";
        string gfoutXML = o2U8Handler.GetResultFromBack(quryXML, ref issucess, ref error);
        if (issucess != "")
            return issucess;
        if (error != "")
        {
            return error;
        }
        return gfoutXML;
    }

    /// <summary>
    /// Sends the query to the online platform and returns its raw result. Any error text comes back
    /// through the ref parameter, which is cleared before the call, and the success flag and
    /// message are discarded.
    /// </summary>
    private string getVipCustomerByUE(string quryXML,ref string error)
    {
        O2OU8Handler o2U8Handler = new O2OU8Handler();
     error = "";
        string issucess = "";
        string message = "";
        string gfoutXML = o2U8Handler.GetResultFromBackUE(quryXML, ref error, ref issucess,ref message);
        return gfoutXML;
    }

    /// <summary>
    /// Builds the U8 member query XML. The search value is matched with "or" against code, name,
    /// mobile, ID number and landline. The last field gets an empty logic so that it closes the
    /// chain. With neither argument set, no field elements are written at all.
    /// </summary>
    public string CreateBackQueryXml(string sender,string DecryptValue,string wechatmemberid)
    {
        // SecurityElement.Escape also escapes apostrophes, so the values can sit inside the
        // single-quoted attributes below.
        sender = SecurityElement.Escape(sender);
        DecryptValue = SecurityElement.Escape(DecryptValue);
        wechatmemberid = SecurityElement.Escape(wechatmemberid);
        String backXML = @"<?xml version='1.0' encoding='utf-8'?> 
                                <ufinterface  sender='" + sender + @"' receiver='u8'  roottag='vm_memberh1b1' proc='query'  maxdataitems='2000'  needpage='' codeexchanged='n' paginate='0'> 
                               <vm_memberh1b1 importfile='' exportfile='' code='' bincrementout='n'> ";
        if (!string.IsNullOrEmpty(DecryptValue))
        {
            backXML += " <field name='cCode' operation='=' value='" + DecryptValue + @"' logic='or' /> 
                              <field name='cname' operation='=' value='" + DecryptValue + @"' logic='or' /> 
                              <field name='cmobilephone' operation='=' value='" + DecryptValue + @"' logic='or' /> 
                               <field name='cvalidcardnum' operation='=' value='" + DecryptValue + @"' logic='or' /> ";
            // When a wechat member id follows, cphone keeps logic 'or' and the wechatmemberid
            // field closes the chain; otherwise cphone itself closes it.
            if (string.IsNullOrEmpty(wechatmemberid))
                backXML += "<field name='cphone' operation='=' value='" + DecryptValue + @"' logic='' />  ";
            else
                backXML += "<field name='cphone' operation='=' value='" + DecryptValue + @"' logic='or' />  ";
        }
        if (!string.IsNullOrEmpty(wechatmemberid))
        {
            backXML += " <field name='wechatmemberid' operation='=' value='" + wechatmemberid + @"' logic='' /> ";
        }
        backXML += "</vm_memberh1b1>  </ufinterface>";
        return backXML;
    }

    /// <summary>
    /// Builds the JSON query sent to the online platform. The first page of up to 1000 members is
    /// requested, and a member level must be set. The field list names the elements that
    /// InsertVipInfo later reads, such as mid, out_code and the define fields.
    /// </summary>
    public string CreateTaldaVelQueryXml(string DecryptValue, string wechatmemberid)
    {
        DecryptValue = EscapeJsonValue(DecryptValue);
        wechatmemberid = EscapeJsonValue(wechatmemberid);
        String jsonstr = "{\"conditions\":[";
        if (!string.IsNullOrEmpty(DecryptValue))
        {
            // The name, username and card conditions use "like", and together with the first phone
            // condition they share group 1.
            jsonstr += "{\"name\":\"realname\",\"value1\":\"" + DecryptValue + "\",\"type\":\"string\",\"op\":\"like\" ,\"group\":1},";
            jsonstr += " {\"name\":\"username\",\"value1\":\"" + DecryptValue + "\",\"type\":\"string\",\"op\":\"like\" ,\"group\":1} ,";
            jsonstr += " {\"name\":\"card_no\",\"value1\":\"" + DecryptValue + "\",\"type\":\"string\",\"op\":\"like\" ,\"group\":1}, ";
            jsonstr += " {\"name\":\"phone\",\"value1\":\"" + DecryptValue + "\",\"type\":\"string\",\"op\":\"eq\" ,\"group\":1} ";
            // The extra ungrouped phone condition is added only when no wechat member id is given.
            if (string.IsNullOrEmpty(wechatmemberid))
                jsonstr += " ,{\"name\":\"phone\",\"value1\":\"" + DecryptValue + "\",\"type\":\"string\",\"op\":\"eq\" } ";

        }
        if (!string.IsNullOrEmpty(wechatmemberid))
        {
            // The leading comma before mid is written only when search conditions precede it, so
            // the array stays comma-separated.
            if (string.IsNullOrEmpty(DecryptValue))
                jsonstr += " {\"name\":\"mid\",\"value1\":\"" + wechatmemberid + "\",\"type\":\"string\",\"op\":\"eq\" } ";
            else
                jsonstr += " ,{\"name\":\"mid\",\"value1\":\"" + wechatmemberid + "\",\"type\":\"string\",\"op\":\"eq\" } ";
        }
        // The level condition is appended in every case, so members without a level are excluded
        // from the result.
        jsonstr += " ,{\"name\":\"level_code\",\"value1\":\"\",\"type\":\"string\",\"entity\":\"MemberLevel\",\"op\":\"is_not_null\" } ";
        jsonstr += " ],";
        //pager
        jsonstr += "\"pager\":{\"pageIndex\":1,\"pageSize\":1000,\"totalPage\":null,\"totalCount\":null}";
        jsonstr += " ,";
        //fields
        jsonstr += "\"fields\":[";
        jsonstr += "{\"name\":\"mid\"},"; // 会员ID
        jsonstr += " {\"name\":\"username\"},";
        jsonstr += " {\"name\":\"realname\"},";
        jsonstr += " {\"name\":\"birthday\",\"format\":\"Y-m-d\"},";
        jsonstr += " {\"name\":\"phone\"},";
        jsonstr += " {\"name\":\"email\"},";
        jsonstr += " {\"name\":\"source_type\"},"; // 会员类型
        jsonstr += " {\"name\":\"out_code\",\"entity\":\"Store\"},"; // 门店编码
        jsonstr += " {\"name\":\"is_stop\"},";
        jsonstr += " {\"name\":\"open_id\"},";
        jsonstr += " {\"name\":\"recommender\"},";
        jsonstr += " {\"name\":\"recommend_time\",\"format\":\"Y-m-d H:i:s\"},";
        jsonstr += " {\"name\":\"phone\"},";
        jsonstr += " {\"name\":\"source\"},"; // 会员来源
        jsonstr += " {\"name\":\"sex\"},";
        jsonstr += " {\"name\":\"identity_type\"},";
        jsonstr += " {\"name\":\"identity_num\"},";
        jsonstr += " {\"name\":\"address\"},";
        jsonstr += " {\"name\":\"zipcode\"},";
        jsonstr += " {\"name\":\"level_code\",\"entity\":\"MemberLevel\"},"; // 等级编码
        jsonstr += " {\"name\":\"level_name\",\"entity\":\"MemberLevel\"},";
        jsonstr += " {\"name\":\"stop_time\",\"format\":\"Y-m-d H:i:s\"},";
        jsonstr += " {\"name\":\"create_time\",\"format\":\"Y-m-d H:i:s\"},";
        jsonstr += " {\"name\":\"define1\"},";
        jsonstr += " {\"name\":\"define2\"},";
        jsonstr += " {\"name\":\"define3\"},";
        jsonstr += " {\"name\":\"define4\"},";
        jsonstr += " {\"name\":\"define5\"},";
        jsonstr += " {\"name\":\"define6\"},";
        jsonstr += " {\"name\":\"define7\"},";
        jsonstr += " {\"name\":\"define8\"},";
        jsonstr += " {\"name\":\"define9\"},";
        jsonstr += " {\"name\":\"define10\"},";
        jsonstr += " {\"name\":\"define11\"},";
        jsonstr += " {\"name\":\"define12\"},";
        jsonstr += " {\"name\":\"define13\"},";
        jsonstr += " {\"name\":\"define14\"},";
        jsonstr += " {\"name\":\"define15\"},";
        jsonstr += " {\"name\":\"define16\"},";
        jsonstr += " {\"name\":\"define17\"},";
        jsonstr += " {\"name\":\"define18\"},";  // 文本类型18-20
        jsonstr += " {\"name\":\"define19\"},";
        jsonstr += " {\"name\":\"define20\"},";
        jsonstr += " {\"name\":\"define21\"},";  // 数值类型21和22
        jsonstr += " {\"name\":\"define22\"},";
        jsonstr += " {\"name\":\"define23\"},";  // 金额类型23和24
        jsonstr += " {\"name\":\"define24\"},";
        jsonstr += " {\"name\":\"define25\"},"; //日期类型25和26
        jsonstr += " {\"name\":\"define26\"},";
        jsonstr += " {\"name\":\"define27\"},";// 大数类型27-30
        jsonstr += " {\"name\":\"define28\"},";
        jsonstr += " {\"name\":\"define29\"},";
        jsonstr += " {\"name\":\"define30\"}";
        jsonstr += " ]";
        jsonstr += "}";
        return jsonstr;

    }
}
