/*
 * Pushes retail member data to a remote HTTP service, one brand at a time and in pages, and keeps
 * a resumable cursor for each brand and item in the WXDataSync table. SynchConsumerData checks the
 * enable switch and loads the brand tokens, base URL and page size. For each brand it then syncs
 * members, points and consumption records, and for the first brand only it also syncs stored-card
 * records. Each item follows the same order: read or create its WXDataSync row, get a page count
 * from calYiLianupSize, and call a send method once per page, passing the last sent key back in as
 * @MinID. The cycle ends with an update that rolls the row's dates forward. Each send method turns
 * a DataSet page into a JSON array, posts it, checks the flag in the reply and writes the new key
 * back.
 */
using System;
using System.Collections.Generic;
using System.EnterpriseServices;
using System.Runtime.InteropServices;
using System.Data.SqlClient;
using System.Xml;
using Newtonsoft;
using System.Data;
using Newtonsoft.Json;
using UFIDA.U8.DRP.Lib.Base.ComPlus;


namespace UFIDA.U8.RM.Lib.Business.U8RM_TaldaVel
{
    /// <summary>
    /// COM+ component with a fixed ProgId and Guid that runs outside any COM+ transaction.
    /// SynchConsumerData drives the other public methods, which are its individual steps.
    /// </summary>
    [ProgId("U8RM_TaldaVel.TaldaVelDataSync")]
    [ComVisible(true),
    Transaction(TransactionOption.NotSupported),
    Guid("EA6ACD0C-1F6F-4E44-A1E4-B94A147DBE8F")]
    public class TaldaVelDataSync : U8DRP_ComPlusBase, ITaldaVelDataSync
    {


        #region 同步会员
        /// <summary>
        /// Always returns an empty string, so the outcome is carried only by ErrDesc. ErrDesc is
        /// empty on full success. It holds a single message when a member or stored-card page fails
        /// or an exception is thrown. It holds the joined messages when point or consumption-record
        /// pages fail, and those failures do not stop the remaining items or brands.
        /// </summary>
        public string SynchConsumerData(string UserInfo, string StrInXML, ref string StrOutXML, ref string ErrDesc)
        {
            ErrDesc = "";

            // Only the value "1" in the UEServer parameter enables the run. A missing row comes
            // back as "" and is rejected below like any other value.
            string strTaldaVel = isTaldaVelUse(UserInfo, ref ErrDesc);
            if (ErrDesc != "")
            {
                return "";
            }
            if (strTaldaVel != "1")
            {
                ErrDesc = "请在启动参数里勾选适配U会员！";
                return "";
            }

            // Each TaldaVelTokenInfo row gives one brand with its own access token and secret, and
            // the loop below runs the whole item sequence once for each entry.
            List<UETokInfo> tokenlist = getTaldaVelAuth(UserInfo, ref ErrDesc);//获取所有品牌的token
            if (ErrDesc != "")
            {
                return "";
            }
            if (tokenlist.Count == 0)
            {
                ErrDesc = "请使用管理员手机号在启用参数中进行U会员授权！";
                return "";
            }

            TaldaVelSet upset = new TaldaVelSet();

            DBHelp dbow = new DBHelp();
            // One id for the whole run. It tags the member id rows written to TaldaVelVipTemp by all
            // brands.
            string fchrmainid = Guid.NewGuid().ToString();
            // getTaldaVelIP supplies the base URL. Each endpoint path from TaldaVelInterFaceName
            // and the query string with the access token are appended to it for every request.
            string ipurl = upset.getTaldaVelIP(UserInfo, ref ErrDesc);
            if (string.IsNullOrEmpty(ipurl))
            {
                ErrDesc = "请配置U会员访问地址！";
                return "";
            }

            WXDataSyncInfo dinfo = null;
            // Built once and reused for every brand and every member page as the @Defines
            // parameter.
            string userdef = getUserDefInfo(UserInfo);
            string fchrId = "";
            string fdtmExecDate = "";
            string LastConsumeTime = "";
            int size = 0;
            string serviceUrl = "";
            int cnt = 0;
            string strdate = "";

            // The page size from sys_UserPara serves two purposes: calYiLianupSize uses it to
            // count pages, and the send methods pass it as @PageSize. It is 0 when the parameter
            // is missing, and calYiLianupSize then divides by zero, reporting that through ErrDesc
            // with a page count of 0.
            int ilrow = isYiLianupRow(UserInfo, ref ErrDesc);


            string procName = "";

            string tmperr = "";
            bool consumeAdd = false;

            SqlConnection userbase = dbow.crateOpenConection(UserInfo);
            try
            {
                userbase.Open();


                foreach (UETokInfo tokeninfo in tokenlist)
                {
                    // The WXDataSync row for this brand and item holds the cursor: fdtmExecDate,
                    // fdtmLastSyncDate and the last sent key in fchrRetailVouchDetailId. The same
                    // three variables are shared by all items and reloaded from each item's own
                    // row.
                    dinfo = getWXDataSync(userbase, tokeninfo.FchrBrandID, "TaldaVelVIPConsumer");
                    if (dinfo == null)
                    {
                        insertWXDataSync(userbase, tokeninfo.FchrBrandID, "TaldaVelVIPConsumer");
                    }
                    else
                    {
                        fdtmExecDate = dinfo.FdtmExecDate;
                        LastConsumeTime = dinfo.FdtmLastSyncDate;
                        fchrId = dinfo.FchrRetailVouchDetailId;
                    }
                    // Returns a number of pages, not rows. For example, 250 pending rows with a
                    // page size of 100 give 3 calls in the loop below. The final argument 1 is
                    // passed to the procedure as @bigzero.
                    size = calYiLianupSize(userbase, "procGetVipInfoForTaldaVel", fdtmExecDate, LastConsumeTime, tokeninfo.FchrBrandID, fchrId, ilrow, ref ErrDesc, 1);
                    for (cnt = 0; cnt < size; cnt++)
                    {
                        // Each call returns the key of the last row it sent. That key is fed back
                        // as @MinID for the next page.
                        fchrId = VipInfoTaldaVelSend(userbase, ipurl, userdef, fdtmExecDate, LastConsumeTime, tokeninfo, fchrId, ilrow, fchrmainid, ref ErrDesc);
                        // A member page failure ends the whole run. The stored key stays at the
                        // last page that succeeded, because the send method only writes it after a
                        // good reply, so the next run resumes there.
                        if (ErrDesc != "")
                        {
                            userbase.Close();
                            return "";
                        }
                    }
                    // Closes the member cycle, using the C# values read at the start. If the row
                    // had an exec date T1 that differs from its last sync date T0, the last sync
                    // date takes the fdtmExecDate column, which every page sent above has already
                    // set to getdate(). Otherwise both dates are set to the current time. The key
                    // is cleared so the next cycle reads an empty key.
                    if ((LastConsumeTime != fdtmExecDate) && (fdtmExecDate != ""))
                    {
                        strdate = "   UPDATE WXDataSync SET fchrRetailVouchDetailId=null,fdtmLastSyncDate=fdtmExecDate ";
                    }
                    else
                    {
                        strdate = " declare @strdate datetime ";
                        strdate += " set @strdate=GETDATE() ";
                        strdate += "   UPDATE WXDataSync SET fchrRetailVouchDetailId=null,fdtmLastSyncDate=@strdate,fdtmExecDate=@strdate ";
                    }
                    // fdtmPreSync keeps the previous last sync value. That value is style-121 text
                    // from getWXDataSync, so it is embedded as a quoted literal.
                    if (LastConsumeTime != "")
                    {
                        strdate += ",fdtmPreSync='" + SqlText(LastConsumeTime) + "'";
                    }

                    strdate = strdate + " WHERE fchrItem = 'TaldaVelVIPConsumer' and fchrBrandID='" + SqlText(tokeninfo.FchrBrandID) + "' ";
                    //同时将会员表中的微信ID回写了
                    strdate += "  update vipconsumer set fintWechatID=yvt.fintWebChatID,fdtmLastModifyTime=GETDATE()  from TaldaVelVipTemp yvt with(nolock) where vipconsumer.fchrVIPConsumerID=yvt.fchrVIPConsumerID and vipconsumer.fintWechatID is null ";
                    // Every page of this brand has already been sent, so TaldaVelVipTemp can be
                    // emptied once the ids are copied.
                    strdate +="  truncate table TaldaVelVipTemp ";

                    // All three statements run as one batch only after every member page of this
                    // brand has been sent. Member rows that already carry an id keep it.
                    dbow.ExecBackNonQuery(strdate, userbase);

                    //会员积分
                    dinfo = getWXDataSync(userbase, tokeninfo.FchrBrandID, "TaldaVelVIPPointRecord");
                    // tempfchrId holds the stored points key, because the first pass below
                    // overwrites fchrId.
                    string tempfchrId = "";
                    if (dinfo == null)
                    {
                        insertWXDataSync(userbase, tokeninfo.FchrBrandID, "TaldaVelVIPPointRecord");
                    }
                    else
                    {
                        fdtmExecDate = dinfo.FdtmExecDate;
                        LastConsumeTime = dinfo.FdtmLastSyncDate;
                        fchrId = dinfo.FchrRetailVouchDetailId;
                        tempfchrId = dinfo.FchrRetailVouchDetailId;
                    }
                    //url
                    serviceUrl = ipurl+TaldaVelInterFaceName.ylpointbatchupload+"?access_token=" + tokeninfo.Fchraccesstoken;
                    procName = "procGetVipPointForTaldaVel";

                    // First points pass, with @bigzero 1. An error breaks out of the page loop and
                    // is collected below instead of ending the run.
                    size = calYiLianupSize(userbase, procName, fdtmExecDate, LastConsumeTime, tokeninfo.FchrBrandID, fchrId, ilrow, ref ErrDesc, 1);
                    for (cnt = 0; cnt < size; cnt++)
                    {
                        fchrId = VipTaldaVelSend(userbase, serviceUrl, fdtmExecDate, LastConsumeTime, tokeninfo, fchrId, ilrow, procName, "TaldaVelVIPPointRecord", "out_sys_key", ref ErrDesc,1);
                        if (ErrDesc != "")
                        {
                            break;
                        }
                    }
                    //牵扯到积分合计和明细行对不上的问题  需要特殊处理
                    if (ErrDesc == "")
                    {
                        // Picks the start key for the second pass, which uses @bigzero 0. When the
                        // first pass sent no pages and a key is at hand, it resumes from the
                        // stored key; otherwise it starts from an empty key, whatever key the
                        // first pass reached.
                        if (size == 0 && !string.IsNullOrEmpty(fchrId))
                        {
                            fchrId = tempfchrId;
                        }
                        else
                        {
                            fchrId = "";
                        }
                        // Both passes write to the same TaldaVelVIPPointRecord row, so each page
                        // of the second pass overwrites the key written by the first.
                        size = calYiLianupSize(userbase, procName, fdtmExecDate, LastConsumeTime, tokeninfo.FchrBrandID, fchrId, ilrow, ref ErrDesc, 0);
                        for (cnt = 0; cnt < size; cnt++)
                        {
                            fchrId = VipTaldaVelSend(userbase, serviceUrl, fdtmExecDate, LastConsumeTime, tokeninfo, fchrId, ilrow, procName, "TaldaVelVIPPointRecord", "out_sys_key", ref ErrDesc,0);
                            if (ErrDesc != "")
                            {
                                break;
                            }
                        }
                    }

                    // The points cycle is closed only when both passes succeed. On failure the row
                    // keeps its key and exec date so the next run retries, the message is queued
                    // in tmperr, and ErrDesc is cleared so the next item can run.
                    if (ErrDesc == "")
                    {
                        if ((LastConsumeTime != fdtmExecDate) && (fdtmExecDate != ""))
                        {
                            strdate = "   UPDATE WXDataSync SET fchrRetailVouchDetailId=null,fdtmLastSyncDate=fdtmExecDate ";
                        }
                        else
                        {
                            strdate = " declare @strdate datetime ";
                            strdate += " set @strdate=GETDATE() ";
                            strdate += "   UPDATE WXDataSync SET fchrRetailVouchDetailId=null,fdtmLastSyncDate=@strdate,fdtmExecDate=@strdate ";
                        }
                        if (LastConsumeTime != "")
                        {
                            strdate += ",fdtmPreSync='" + SqlText(LastConsumeTime) + "'";
                        }

                        strdate = strdate + " WHERE fchrItem = 'TaldaVelVIPPointRecord' and fchrBrandID='" + SqlText(tokeninfo.FchrBrandID) + "' ";
                        dbow.ExecBackNonQuery(strdate, userbase);
                    }
                    else
                    {
                        tmperr = tmperr + "会员积分同步错误：" + ErrDesc + " ";
                        ErrDesc = "";
                    }




                    //会员消费明细 同积分一样  有一张汇总表 在明细表 汇总的那条记录只推送一次  。当前字段已经碰到压力了，不能修改字段了 再修改就会造成和U会员的字段对不上了
                    dinfo = getWXDataSync(userbase, tokeninfo.FchrBrandID, "TaldaVelVipConsumerRecord");
                    if (dinfo == null)
                    {
                        insertWXDataSync(userbase, tokeninfo.FchrBrandID, "TaldaVelVipConsumerRecord");
                    }
                    else
                    {
                        fdtmExecDate = dinfo.FdtmExecDate;
                        LastConsumeTime = dinfo.FdtmLastSyncDate;
                        fchrId = dinfo.FchrRetailVouchDetailId;
                    }
                    //url
                    serviceUrl = ipurl + TaldaVelInterFaceName.ylordbatchupload + "?access_token=" + tokeninfo.Fchraccesstoken;
                    procName = "procSendVipRecordToTaldaVel";

                    // Consumption records use a single pass with @bigzero 1 and follow the same
                    // close and error-queueing rules as points.
                    size = calYiLianupSize(userbase, procName, fdtmExecDate, LastConsumeTime, tokeninfo.FchrBrandID, fchrId, ilrow, ref ErrDesc, 1);
                    for (cnt = 0; cnt < size; cnt++)
                    {
                        fchrId = VipTaldaVelSend(userbase, serviceUrl, fdtmExecDate, LastConsumeTime, tokeninfo, fchrId, ilrow, procName, "TaldaVelVipConsumerRecord", "out_sys_key", ref ErrDesc,1);
                        if (ErrDesc != "")
                        {
                            break;
                        }
                    }

                    if (ErrDesc == "")
                    {
                        if ((LastConsumeTime != fdtmExecDate) && (fdtmExecDate != ""))
                        {
                            strdate = "   UPDATE WXDataSync SET fchrRetailVouchDetailId=null,fdtmLastSyncDate=fdtmExecDate ";
                        }
                        else
                        {
                            strdate = " declare @strdate datetime ";
                            strdate += " set @strdate=GETDATE() ";
                            strdate += "   UPDATE WXDataSync SET fchrRetailVouchDetailId=null,fdtmLastSyncDate=@strdate,fdtmExecDate=@strdate ";
                        }
                        if (LastConsumeTime != "")
                        {
                            strdate += ",fdtmPreSync='" + SqlText(LastConsumeTime) + "'";
                        }

                        strdate = strdate + " WHERE fchrItem = 'TaldaVelVipConsumerRecord' and fchrBrandID='" + SqlText(tokeninfo.FchrBrandID) + "' ";
                        dbow.ExecBackNonQuery(strdate, userbase);
                    }
                    else
                    {
                        tmperr = tmperr + "会员消费明细同步错误：" + ErrDesc + " ";
                        ErrDesc = "";
                    }

                    //储值卡充值记录
                    if (!consumeAdd)
                    {
                        // Stored-card records are sent only for the first brand in tokenlist,
                        // because consumeAdd is set at the end of this block. Unlike points, a
                        // failure here ends the whole run.
                        dinfo = getWXDataSync(userbase, tokeninfo.FchrBrandID, "TaldaVelStoredCardRecord");
                        if (dinfo == null)
                        {
                            insertWXDataSync(userbase, tokeninfo.FchrBrandID, "TaldaVelStoredCardRecord");
                        }
                        else
                        {
                            fdtmExecDate = dinfo.FdtmExecDate;
                            LastConsumeTime = dinfo.FdtmLastSyncDate;
                            fchrId = dinfo.FchrRetailVouchDetailId;
                        }
                        size = calYiLianupSize(userbase, "procSendStoredCardRecordToTaldaVel", fdtmExecDate, LastConsumeTime, tokeninfo.FchrBrandID, fchrId, ilrow, ref ErrDesc, 1);
                        for (cnt = 0; cnt < size; cnt++)
                        {
                            // The ids returned for stored cards are staged in
                            // TaldaVelStoredCardTemp. Unlike TaldaVelVipTemp, nothing in this
                            // method copies or truncates that table.
                            fchrId = StoredCardRecordTaldaVelSend(userbase, ipurl, fdtmExecDate, LastConsumeTime, tokeninfo, fchrId, ilrow, fchrmainid, ref ErrDesc);
                            if (ErrDesc != "")
                            {
                                userbase.Close();
                                return "";
                            }
                        }
                        if ((LastConsumeTime != fdtmExecDate) && (fdtmExecDate != ""))
                        {
                            strdate = "   UPDATE WXDataSync SET fchrRetailVouchDetailId=null,fdtmLastSyncDate=fdtmExecDate ";
                        }
                        else
                        {
                            strdate = " declare @strdate datetime ";
                            strdate += " set @strdate=GETDATE() ";
                            strdate += "   UPDATE WXDataSync SET fchrRetailVouchDetailId=null,fdtmLastSyncDate=@strdate,fdtmExecDate=@strdate ";
                        }
                        if (LastConsumeTime != "")
                        {
                            strdate += ",fdtmPreSync='" + SqlText(LastConsumeTime) + "'";
                        }
                        strdate = strdate + " WHERE fchrItem = 'TaldaVelStoredCardRecord' and fchrBrandID='" + SqlText(tokeninfo.FchrBrandID) + "' ";
                        dbow.ExecBackNonQuery(strdate, userbase);
                        //先傳一次即可
                        consumeAdd = true;
                    }
                }

                // Non-fatal point and consumption-record errors from all brands are reported
                // together once the loop has finished.
                if (tmperr != "")
                {
                    ErrDesc = tmperr;
                }
            }catch(Exception ex)
            {
                // An exception, including one from a SQL batch, replaces any queued messages and
                // stops the run at the brand and item where it occurred.
                ErrDesc = ex.Message;
            }
            userbase.Close();


            return "";
        }


        /// <summary>
        /// Sends one page of members for a brand and returns the out_code of the last row in it, or
        /// "" after a failed reply or an exception. Here size is the page size, not a page count.
        /// The returned ids are staged under fchrmainID, and the cursor is advanced in the same SQL
        /// call.
        /// </summary>
        public string VipInfoTaldaVelSend(SqlConnection UserInfo, string ipurl, string userdef, string fdtmExecDate, string LastConsumeTime, UETokInfo tokeinfo, string fchrId, int size, string fchrmainID, ref string ErrDesc)
        {
            ErrDesc = "";
            string rstid = fchrId;
            XmlDocument xd = new XmlDocument();
            TaldaVelSet upset = new TaldaVelSet();

            DBHelp dbow = new DBHelp();
            string stroutJson = "";
            // Length of the prefix {"NewDataSet":{"Table": that JsonConvert writes before the
            // rows, which is 23 characters. The single quotes have the same length as the double
            // quotes in the real output. This assumes the DataSet XML has NewDataSet as its root
            // and Table as its row element.
            int way = "{'NewDataSet':{'Table':".Length;
            DataSet tmpds = null;
            string tmpxml;
            string json = "";
            string requesturl;

            XmlNodeList xmlnl;
            
            string sqltemp;
            try
            {
                SqlParameter[] param = {
                       new SqlParameter("@fdtmExecDate", SqlDbType.VarChar),
                       new SqlParameter("@fchrBrandID", SqlDbType.VarChar),
                       new SqlParameter("@PageSize", SqlDbType.Float),
                       new SqlParameter("@MinID", SqlDbType.VarChar),
                       new SqlParameter("@LastConsumeTime", SqlDbType.VarChar),
                       new SqlParameter("@Defines", SqlDbType.VarChar)};
                param[0].Value = fdtmExecDate;
                param[1].Value = tokeinfo.FchrBrandID;
                // With a page size of 0, @PageSize is left without a value.
                if (size > 0)
                {
                    param[2].Value = size;
                }
                param[3].Value = rstid;
                param[4].Value = LastConsumeTime;
                // @Defines carries the extra column list built by getUserDefInfo.
                param[5].Value = userdef;
                tmpds = dbow.ExecProcD("procGetVipInfoForTaldaVel", UserInfo, param);
                #region 处理数据
                if ((tmpds != null) && (tmpds.Tables.Count > 0) && (tmpds.Tables[0].Rows.Count > 0))
                {
                    // The new key is read before posting, but on any failure the method returns
                    // "", and the WXDataSync row only moves after a good reply.
                    rstid = tmpds.Tables[0].Rows[tmpds.Tables[0].Rows.Count - 1]["out_code"].ToString();


                    tmpxml = tmpds.GetXml();
                    xd.LoadXml(tmpxml);
                    json = JsonConvert.SerializeXmlNode(xd.DocumentElement);
                    // Cuts off the prefix and the two closing braces, leaving only the rows.
                    // JSON.NET writes several Table elements as an array but a single one as an
                    // object, so a one-row page is wrapped in brackets to be sent as an array as
                    // well. For example, {"NewDataSet":{"Table":{"out_code":"7"}}} becomes
                    // [{"out_code":"7"}].
                    json = json.Substring(way, json.Length - way - 2);
                    if (json.IndexOf("[") < 0)
                    {
                        json = "[" + json + "]";
                    }
                    requesturl = ipurl+TaldaVelInterFaceName.ylmembbatchupload+ "?access_token=" + tokeinfo.Fchraccesstoken;

                    stroutJson = upset.UEPostToServer(requesturl, json, tokeinfo.FchrSecret, ref ErrDesc);
                    // The reply is wrapped under a root property so DeserializeXmlNode gets a
                    // single root element. flag, errormsg and each data entry then become child
                    // elements of root.
                    stroutJson = "{\"root\":" + stroutJson + "}";
                    xd = JsonConvert.DeserializeXmlNode(stroutJson);
                    if (xd != null)
                    {
                        // Any flag other than "1" fails the page. A reply with no flag node throws
                        // here and is reported through the catch.
                        string flag = xd.DocumentElement.SelectSingleNode("flag").InnerText;
                        if (flag != "1")//失败
                        {
                            ErrDesc = xd.DocumentElement.SelectSingleNode("errormsg").InnerText;
                            ErrDesc = "U会员返回错误：" + ErrDesc;

                            return "";
                        }

                        // Each data entry that has a mid yields one staging row pairing that mid
                        // with its out_code. Entries without a mid are skipped.
                        xmlnl = xd.DocumentElement.SelectNodes("data");
                        sqltemp = "";
                        if ((xmlnl != null) && (xmlnl.Count > 0))
                        {
                            foreach (XmlNode xnv in xmlnl)
                            {
                                if (xnv.SelectSingleNode("mid") != null)
                                {
                                    sqltemp = sqltemp + " insert into TaldaVelVipTemp(fchrMainID,fchrBrandID,fintWebChatID,fchrVipConsumerID) select '"+SqlText(fchrmainID)+"','"+ SqlText(tokeinfo.FchrBrandID) + "','" + SqlText(xnv.SelectSingleNode("mid").InnerText) + "'";
                                    sqltemp = sqltemp + ",'"+ SqlText(xnv.SelectSingleNode("out_code").InnerText) + "'";
                                }
                            }
                        }

                        // The staging inserts and the cursor update go to the database in a single
                        // call. fdtmExecDate is set to the current time, and the closing step in
                        // SynchConsumerData later copies it into fdtmLastSyncDate.
                        sqltemp = sqltemp + "   UPDATE WXDataSync SET fchrRetailVouchDetailId='" + SqlText(rstid) + "',fdtmExecDate=getdate() WHERE fchrItem = 'TaldaVelVIPConsumer' and fchrBrandID='" + SqlText(tokeinfo.FchrBrandID) + "'";

                        dbow.ExecBackNonQuery(sqltemp, UserInfo);
                    }

                }
                #endregion
            }
            catch (Exception ex)
            {
                ErrDesc = ex.Message;
                return "";
            }
            tmpds = null;
            xd = null;
            return rstid;
        }



        /// <summary>
        /// Same page flow as for members, but keyed on fchrID. It stages the returned ids in
        /// TaldaVelStoredCardTemp together with the time they were added.
        /// </summary>
        public string StoredCardRecordTaldaVelSend(SqlConnection UserInfo, string ipurl, string fdtmExecDate, string LastConsumeTime, UETokInfo tokeinfo, string fchrId, int size, string fchrmainID, ref string ErrDesc)
        {
            // Follows the same steps as VipInfoTaldaVelSend: the cursor moves only after a flag of
            // "1", and the method returns "" on failure.
            ErrDesc = "";
            string rstid = fchrId;
            XmlDocument xd = new XmlDocument();
            TaldaVelSet upset = new TaldaVelSet();

            DBHelp dbow = new DBHelp();
            string stroutJson = "";
            int way = "{'NewDataSet':{'Table':".Length;
            DataSet tmpds = null;
            string tmpxml;
            string json = "";
            string requesturl;

            XmlNodeList xmlnl;
            string sqltemp;
            try
            {
                SqlParameter[] param = {
                       new SqlParameter("@fdtmExecDate", SqlDbType.VarChar),
                       new SqlParameter("@fchrBrandID", SqlDbType.VarChar),
                       new SqlParameter("@PageSize", SqlDbType.Float),
                       new SqlParameter("@MinID", SqlDbType.VarChar),
                       new SqlParameter("@LastConsumeTime", SqlDbType.VarChar)};
                param[0].Value = fdtmExecDate;
                param[1].Value = tokeinfo.FchrBrandID;
                if (size > 0)
                {
                    param[2].Value = size;
                }
                param[3].Value = rstid;
                param[4].Value = LastConsumeTime;
                // No @Defines is sent; the procedure receives only these five parameters.
                tmpds = dbow.ExecProcD("procSendStoredCardRecordToTaldaVel", UserInfo, param);
                #region 处理数据
                if ((tmpds != null) && (tmpds.Tables.Count > 0) && (tmpds.Tables[0].Rows.Count > 0))
                {
                    rstid = tmpds.Tables[0].Rows[tmpds.Tables[0].Rows.Count - 1]["fchrID"].ToString();


                    tmpxml = tmpds.GetXml();
                    xd.LoadXml(tmpxml);
                    json = JsonConvert.SerializeXmlNode(xd.DocumentElement);
                    // Same prefix stripping and array wrapping as for members, so the 23-character
                    // prefix length applies here too.
                    json = json.Substring(way, json.Length - way - 2);
                    if (json.IndexOf("[") < 0)
                    {
                        json = "[" + json + "]";
                    }
                    requesturl = ipurl + TaldaVelInterFaceName.ylrecordsUpload + "?access_token=" + tokeinfo.Fchraccesstoken;
                    stroutJson = upset.UEPostToServer(requesturl, json, tokeinfo.FchrSecret, ref ErrDesc);
                    stroutJson = "{\"root\":" + stroutJson + "}";
                    xd = JsonConvert.DeserializeXmlNode(stroutJson);
                    if (xd != null)
                    {
                        string flag = xd.DocumentElement.SelectSingleNode("flag").InnerText;
                        // Returning here leaves the WXDataSync row untouched, so the next run
                        // resends this page from the old key.
                        if (flag != "1")//失败
                        {
                            ErrDesc = xd.DocumentElement.SelectSingleNode("errormsg").InnerText;
                            ErrDesc = "U会员返回错误：" + ErrDesc;

                            return "";
                        }

                        xmlnl = xd.DocumentElement.SelectNodes("data");
                        sqltemp = "";
                        if ((xmlnl != null) && (xmlnl.Count > 0))
                        {
                            foreach (XmlNode xnv in xmlnl)
                            {
                                // Only entries with an id are staged. Such an entry must also
                                // carry fchrID, or the null access throws into the catch.
                                if (xnv.SelectSingleNode("id") != null)
                                {

                                    sqltemp = sqltemp + " insert into TaldaVelStoredCardTemp(fchrBrandID,fintWebChatID,fchrID,fdtmAdd) select '" + SqlText(tokeinfo.FchrBrandID);
                                    sqltemp = sqltemp + "','" + SqlText(xnv.SelectSingleNode("id").InnerText);
                                    sqltemp = sqltemp + "','" + SqlText(xnv.SelectSingleNode("fchrID").InnerText) + "',getDate()";

                                }

                            }
                        }

                        // Advances the TaldaVelStoredCardRecord row in the same call as the
                        // staging inserts.
                        sqltemp = sqltemp + "   UPDATE WXDataSync SET fchrRetailVouchDetailId='" + SqlText(rstid) + "',fdtmExecDate=getdate() WHERE fchrItem = 'TaldaVelStoredCardRecord' and fchrBrandID='" + SqlText(tokeinfo.FchrBrandID) + "'";
                        dbow.ExecBackNonQuery(sqltemp, UserInfo);
                    }

                }
                #endregion
            }
            catch (Exception ex)
            {
                ErrDesc = ex.Message;
                return "";
            }
            tmpds = null;
            xd = null;
            return rstid;
        }

        /// <summary>
        /// Generic page sender for points and consumption records. procName picks the procedure,
        /// strkey names the column whose last value becomes the new key, and itemname selects the
        /// WXDataSync row to advance. Unlike the other two senders, it returns the advanced key
        /// even after a failed flag or a later exception. The caller stops on ErrDesc, and the
        /// stored key is written only on success.
        /// </summary>
        public string VipTaldaVelSend(SqlConnection UserInfo, string serviceUrl, string fdtmExecDate, string LastConsumeTime, UETokInfo tokeinfo, string fchrId, int size, string procName, string itemname,string strkey, ref string ErrDesc,int bigzero)
        {
            ErrDesc = "";
            string rstid = fchrId;
            XmlDocument xd = new XmlDocument();
            TaldaVelSet upset = new TaldaVelSet();

            DBHelp dbow = new DBHelp();
            string stroutJson = "";
            int way = "{'NewDataSet':{'Table':".Length;
            DataSet tmpds = null;
            try
            {
                SqlParameter[] param = {
                       new SqlParameter("@fdtmExecDate", SqlDbType.VarChar),
                       new SqlParameter("@fchrBrandID", SqlDbType.VarChar),
                       new SqlParameter("@MinID", SqlDbType.VarChar),
                       new SqlParameter("@LastConsumeTime", SqlDbType.VarChar),
                       new SqlParameter("@calsum", SqlDbType.Bit),
                       new SqlParameter("@PageSize", SqlDbType.Float),
                        new SqlParameter("@bigzero", SqlDbType.Float)};
                param[0].Value = fdtmExecDate;
                param[1].Value = tokeinfo.FchrBrandID;
                param[2].Value = rstid;
                param[3].Value = LastConsumeTime;
                // @calsum 0 here; calYiLianupSize calls the same procedures with 1 and reads a
                // pagerows count instead.
                param[4].Value = 0;
                if (size > 0)
                {
                    param[5].Value = size;
                }
                // bigzero is passed through unchanged from the caller, so each page uses the same
                // value, 1 or 0, as the page count it belongs to.
                param[6].Value=bigzero;
                tmpds = dbow.ExecProcD(procName, UserInfo, param);
                #region 处理数据
                if ((tmpds != null) && (tmpds.Tables.Count > 0) && (tmpds.Tables[0].Rows.Count > 0))
                {
                    // Both callers pass out_sys_key as strkey, so that column of the last row
                    // becomes the new key.
                    rstid = tmpds.Tables[0].Rows[tmpds.Tables[0].Rows.Count - 1][strkey].ToString();


                    string tmpxml = tmpds.GetXml();
                    xd.LoadXml(tmpxml);
                    string json = JsonConvert.SerializeXmlNode(xd.DocumentElement);
                    json = json.Substring(way, json.Length - way - 2);
                    if (json.IndexOf("[") < 0)
                    {
                        json = "[" + json + "]";
                    }
               
                    stroutJson = upset.UEPostToServer(serviceUrl, json, tokeinfo.FchrSecret, ref ErrDesc);
                    stroutJson = "{\"root\":" + stroutJson + "}";
                    xd = JsonConvert.DeserializeXmlNode(stroutJson);
                    if (xd != null)
                    {
                        string flag = xd.DocumentElement.SelectSingleNode("flag").InnerText;
                        if (flag != "1")//失败
                        {
                            ErrDesc = xd.DocumentElement.SelectSingleNode("errormsg").InnerText;
                            ErrDesc = "U会员返回错误：" + ErrDesc;
                        }
                        else
                        {
                            // Runs only after a flag of "1". It moves fdtmExecDate to the current
                            // time, which the closing step in SynchConsumerData then copies into
                            // fdtmLastSyncDate.
                            string sqltemp = "   UPDATE WXDataSync SET fchrRetailVouchDetailId='" + SqlText(rstid) + "',fdtmExecDate=getdate()  " +
                                "WHERE fchrItem = '" + SqlText(itemname) + "' and fchrBrandID='" + SqlText(tokeinfo.FchrBrandID) + "'";
                            dbow.ExecBackNonQuery(sqltemp, UserInfo);
                        }

                    }

                }
                #endregion
            }
            catch (Exception ex)
            {
                ErrDesc = ex.Message;

            }
            tmpds = null;
            xd = null;
            return rstid;

        }


        private string getUserDefInfo(string userinfo)
        {
            string userdef = "";
            DBHelp dbow = new DBHelp();

            string dbfield = "";//数据库中的字段名称 fchrvipcusdefine10
            string sqltemp = @"select fchrDicDbName,fchrYLUserDef from RM_UserDef_Base with(nolock)  where fchrclass='VIP客户' and  fchrYLUserDef is not null and fchrYLUserDef<>''";

            DataSet tmpds = dbow.ExecBackDataSet(sqltemp, userinfo);
            if ((tmpds != null) && (tmpds.Tables.Count > 0) && (tmpds.Tables[0].Rows.Count > 0))
            {
                for (int i = 0; i < tmpds.Tables[0].Rows.Count; i++)
                {

                    dbfield = tmpds.Tables[0].Rows[i]["fchrDicDbName"].ToString();
                    // Fields 25 and 26, matched regardless of case, go through CONVERT style 121
                    // cut to varchar(19). This keeps yyyy-mm-dd hh:mi:ss and drops the
                    // milliseconds; every other field is cast to varchar(255).
                    if ((dbfield.ToLower() == "fchrvipcusdefine25") || (dbfield.ToLower() == "fchrvipcusdefine26"))
                    {
                        userdef = userdef + ",isnull( convert(varchar(19)," + dbfield + " ,121) ,'')   as " + tmpds.Tables[0].Rows[i]["fchrYLUserDef"].ToString() + "";
                    }
                    else
                    {
                        userdef = userdef + ",isnull(cast(" + dbfield + " as varchar(255)),'')   as " + tmpds.Tables[0].Rows[i]["fchrYLUserDef"].ToString() + "";
                    }
                }
            }
            return userdef;
        }

        #endregion


        #region 公共处理类
        /// <summary>
        /// Doubles single quotes so a value can sit inside a SQL string literal, for example a'b
        /// becomes a''b. null stays null, and string concatenation then adds nothing for it.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// 获取单条WXDataSync记录
        /// </summary>
        /// <param name="userinfo"></param>
        /// <param name="ItemName"></param>
        /// <returns></returns>
        public WXDataSyncInfo getWXDataSync(SqlConnection userinfo, string fchrBrandID, string ItemName)
        {
            // Dates come back as style-121 text, so the caller's check of exec date against last
            // sync date compares two strings of the same format. A null date or key reads back as
            // an empty string. Returns null when the brand has no row for the item; otherwise only
            // the first row is used.
            string sqltemp = "SELECT fbitSyncSettingData,fdtmSetting,fdtmPreSync" +
              ",CONVERT(VARCHAR(30),fdtmLastSyncDate,121)  as fdtmLastSyncDate " +
              ",CONVERT(VARCHAR(30),fdtmExecDate,121) as  fdtmExecDate" +
              ",isnull(CAST( fchrRetailVouchDetailId as varchar(50)),'') as fchrRetailVouchDetailId" +
              ",isnull(CAST( fchrBrandID as varchar(50)),'') as fchrBrandID FROM WXDataSync  WITH(NOLOCK) WHERE fchrItem = '" + SqlText(ItemName) + "' and fchrBrandID='" + SqlText(fchrBrandID) + "'";
            WXDataSyncInfo yinfo = null;
            DBHelp dbhp = new DBHelp();
            DataSet tmpds = dbhp.ExecBackDataSet(sqltemp, userinfo);
            if (tmpds != null && tmpds.Tables.Count > 0 && tmpds.Tables[0].Rows.Count > 0)
            {
                yinfo = new WXDataSyncInfo();
                yinfo.FbitSyncSettingData = tmpds.Tables[0].Rows[0]["fbitSyncSettingData"].ToString();
                yinfo.FdtmSetting = tmpds.Tables[0].Rows[0]["fdtmSetting"].ToString();
                yinfo.FdtmLastSyncDate = tmpds.Tables[0].Rows[0]["fdtmLastSyncDate"].ToString();
                yinfo.FdtmExecDate = tmpds.Tables[0].Rows[0]["fdtmExecDate"].ToString();
                yinfo.FchrRetailVouchDetailId = tmpds.Tables[0].Rows[0]["fchrRetailVouchDetailId"].ToString();
                yinfo.FchrBrandID = tmpds.Tables[0].Rows[0]["fchrBrandID"].ToString();

            }
            return yinfo;
        }

        //植入WXDataSync 中的数据
        public void insertWXDataSync(SqlConnection userinfo, string fchrBrandID, string ItemName)
        {
            string sqltemp = "INSERT INTO [dbo].[WXDataSync] ";
            sqltemp = sqltemp + "([fchrID] ,[fchrItem],[ftinType] ,[fdtmLastSyncDate],[fdtmExecDate],[fchrRetailVouchDetailId] ,[fchrBrandID])";
            // A new row starts with both dates at 1900-01-01 and no key. fchrID is a new GUID and
            // ftinType is fixed at 0.
            sqltemp = sqltemp + " VALUES (NEWID(),'" + SqlText(ItemName) + "',0 ,'1900-01-01','1900-01-01' ,null,'" + SqlText(fchrBrandID) + "') ";

            DBHelp dbhp = new DBHelp();
            dbhp.ExecBackNonQuery(sqltemp, userinfo);
        }


        /// <summary>
        /// Reads the UEServer switch from sys_UserPara in the U8DRP_EntData database rather than
        /// the current one. Returns "" when there is no row or an exception occurs, and in the
        /// latter case the message goes into error.
        /// </summary>
        public string isTaldaVelUse(string userinfo, ref string error)
        {
            error = "";
            string dtuse = "";
            try
            {
                string sqlcd = "SELECT fchrValue FROM U8DRP_EntData..sys_UserPara WITH(NOLOCK) WHERE fchrItem = 'UEServer' ";
                DBHelp dbhp = new DBHelp();
                SqlDataReader tmpdr = dbhp.ExecBackReader(sqlcd, userinfo);
                if (tmpdr.Read())
                {
                    dtuse = tmpdr["fchrValue"].ToString();
                }
            }
            catch (Exception ex)
            {
                error = ex.Message;
            }

            return dtuse;
        }

        /// <summary>
        /// 读取每批上传的行数参数
        /// </summary>
        /// <param name="userinfo"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        public int isYiLianupRow(string userinfo, ref string error)
        {
            error = "";
            int rows = 0;
            string ftmp = "";
            try
            {
                // Unlike the switch above, this parameter is read from sys_UserPara in the current
                // database.
                string sqlcd = "SELECT fchrValue FROM [dbo].[sys_UserPara] WITH(NOLOCK) WHERE fchrItem = 'U8DRP_SYS_CustomerReCordRows'";
                DBHelp dbhp = new DBHelp();
                SqlDataReader tmpdr = dbhp.ExecBackReader(sqlcd, userinfo);
                if (tmpdr.Read())
                {
                    ftmp = tmpdr["fchrValue"].ToString();
                    // An empty value leaves rows at 0. Non-numeric text makes Convert.ToInt32
                    // throw into the catch, so error is set and 0 is returned.
                    if (ftmp != "")
                    {
                        rows = Convert.ToInt32(ftmp);
                    }
                }
            }
            catch (Exception ex)
            {
                error = ex.Message;
            }
            return rows;
        }

        public int calYiLianupSize(SqlConnection userinfo, string proname, string fdtmExecDate, string LastConsumeTime, string fchrBrandID, string fchrId, int size, ref string error,int bigzero)
        {
            int alls = 0;
            int rowcnt = 0;
            int otcnt = 0;
            DataSet tmp = null;
            try
            {
                DBHelp dbow = new DBHelp();
                // No @PageSize is sent here; size is used only for the division below.
                SqlParameter[] param = {
                       new SqlParameter("@fdtmExecDate", SqlDbType.VarChar),
                       new SqlParameter("@fchrBrandID", SqlDbType.VarChar),
                       new SqlParameter("@MinID", SqlDbType.VarChar),
                       new SqlParameter("@LastConsumeTime", SqlDbType.VarChar),
                       new SqlParameter("@calsum",SqlDbType.Bit),
                      new SqlParameter("@bigzero",SqlDbType.Bit)};
                param[0].Value = fdtmExecDate;
                param[1].Value = fchrBrandID;
                param[2].Value = fchrId;
                param[3].Value = LastConsumeTime;
                param[4].Value = 1;
                param[5].Value = bigzero;
                tmp = dbow.ExecProcD(proname, userinfo, param);
                if ((tmp != null) && (tmp.Tables.Count > 0) && (tmp.Tables[0].Rows.Count > 0))
                {
                    if (tmp.Tables[0].Rows[0]["pagerows"] != System.DBNull.Value)
                    {
                        alls = Convert.ToInt32(tmp.Tables[0].Rows[0]["pagerows"]);

                        rowcnt = alls / size;
                        otcnt = alls % size;
                        if (otcnt > 0)
                        {
                            rowcnt = rowcnt + 1;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                error = ex.Message;

            }
            tmp = null;
            return rowcnt;
        }

        //  获取批次证书相关 同一个接口不同的品牌 又不一样的信息 所以需要针对每个品牌每一种资料都获取一次接口令牌
        public List<UETokInfo> getTaldaVelAuth(string userinfo, ref string error)
        {
            // Returns one UETokInfo per TaldaVelTokenInfo row, in whatever order the query returns
            // them. That order decides which brand sends the stored-card records. An empty list
            // with an empty error is rejected by SynchConsumerData with its own message.
            error = "";
            List<UETokInfo> yllist = new List<UETokInfo>();
            UETokInfo ylframe = null;
            try
            {
                DBHelp dbow = new DBHelp();
                string sqltemp = " SELECT  fchrSecret,fchrAppid,fchraccesstoken,fchrBrandID FROM dbo.TaldaVelTokenInfo WITH(NOLOCK)  ";
                DataSet tmpds = dbow.ExecBackDataSet(sqltemp, userinfo);
                if (tmpds != null && tmpds.Tables.Count > 0 && tmpds.Tables[0].Rows.Count > 0)
                {
                    for (int cnt = 0; cnt < tmpds.Tables[0].Rows.Count; cnt++)
                    {
                        ylframe = new UETokInfo();
                        ylframe.FchrSecret = tmpds.Tables[0].Rows[cnt]["fchrSecret"].ToString();
                        ylframe.FchrAppid = tmpds.Tables[0].Rows[cnt]["fchrAppid"].ToString();
                        ylframe.Fchraccesstoken = tmpds.Tables[0].Rows[cnt]["fchraccesstoken"].ToString();
                        ylframe.FchrBrandID = tmpds.Tables[0].Rows[cnt]["fchrBrandID"].ToString();

                        yllist.Add(ylframe);
                    }
                }
            }
            catch (Exception ex)
            {
                error = ex.Message;
            }
            return yllist;
        }
        #endregion


    }
}
