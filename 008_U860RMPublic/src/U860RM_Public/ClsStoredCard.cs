/*
 * Runs a transactional COM+ component for stored-value cards and recharge promotions. It audits or
 * un-audits recharge promotion records, batch-generates cards, reverses card operations tied to
 * gathering voucher detail lines, and checks card organisation, store and integrity rules. Its
 * public methods either take a login XML, from which a late-bound login object yields the
 * connection string, or take the connection string directly. They open a connection, run
 * concatenated SQL or stored procedures through UDataProvider, then vote SetComplete or SetAbort
 * on the surrounding transaction. Card integrity rests on fchrDESString (the DES-encrypted balance
 * from Encrypt) and fchrCryString (a crystring digest of code, account and balance), which
 * CheckAmount recomputes and compares.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections;
using System.Security.Cryptography;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.EnterpriseServices;
using MSXML2;
using UFIDA.U8.DRP.Lib.Base.Common.UData;

using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;

namespace U860RM_Public.U860RM_Public
{
    [ProgId("U860RM_Public.ClsStoredCard"), Transaction(TransactionOption.Required), ClassInterface(ClassInterfaceType.None), Guid("3685912E-DDCB-488A-9DDF-8BFF5631842A"), ComClass("3685912E-DDCB-488A-9DDF-8BFF5631842A", "17783B22-28ED-432B-B257-4CB9AB6405CA", "3685912E-DDCB-488A-9DDF-8BFF5631842A")]
    public partial class ClsStoredCard : ServicedComponent, ClsStoredCard._ClsStoredCard
    {
        /// <summary>
        /// ClassId and EventsId repeat the GUID in the Guid and ComClass attributes on the class,
        /// and InterfaceId matches the Guid on _ClsStoredCard, so a change here must be made in the
        /// attributes as well to keep COM registration consistent.
        /// </summary>
        public const string ClassId = "3685912E-DDCB-488A-9DDF-8BFF5631842A";
        public const string InterfaceId = "17783B22-28ED-432B-B257-4CB9AB6405CA";
        public const string EventsId = "3685912E-DDCB-488A-9DDF-8BFF5631842A";
        const string ErrUnknown = "未知错误";
        /// <summary>
        /// Passed as the error description to UDRP_Helpers.RaiseError on every failure path,
        /// together with a per-method log text or procedure label.
        /// </summary>
        const string myUnhandledError = "U860RM_Public.ClsStoredCard";
        /// <summary>
        /// Late-bound message lookup created in the constructor; SetCrystring calls its
        /// GetLangeMessage member to fetch a localized not-found text by resource key.
        /// </summary>
        object getms;
        /// <summary>
        /// Used as both DES key and IV by Encrypt for balances and batch passwords. DES takes
        /// exactly 8 bytes, so this must encode to 8 ASCII characters. Under a different key,
        /// existing fchrDESString values and encrypted passwords would no longer decrypt to their
        /// original text.
        /// </summary>
        const string desKey = "CHANGEME";

        /// <summary>
        /// Creates the late-bound message lookup object once per instance, so every call on this
        /// instance shares it.
        /// </summary>
        public ClsStoredCard()
        {
            this.getms = new U8RM_LanguageLib.GetMessage();
        }

        /// <summary>
        /// Loads the login XML into a DOM and returns the name attribute of its root element;
        /// BatchGenStoredCard uses it as the operator name. If the XML does not load,
        /// documentElement is null and the attribute read throws, which a caller's try block turns
        /// into an error result.
        /// </summary>
        private string getUserName(string userinfo)
        {
            string getUserNameRet = null;
            DOMDocument objDom = null;
            objDom = new DOMDocumentClass();
            objDom.loadXML(userinfo);
            getUserNameRet = Conversions.ToString(objDom.documentElement.getAttribute("name"));
            return getUserNameRet;
        }

        /// <summary>
        /// Audits (AuditType "1") or cancels the audit (any other AuditType) of the recharge
        /// promotion records listed in the Receipt element of inXML. All checks and updates run as
        /// one SQL batch over temp tables, so valid records are changed even when others are
        /// rejected. Each rejected record adds one line to ErrDesc. The return value and outXml are
        /// never set, so callers must read ErrDesc, which is only overwritten here when errors come
        /// back.
        /// </summary>
        public object RechargePloyAudit(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            object RechargePloyAuditRet = null;
            string strError = null;
            ProjectData.ClearProjectError();
            string LoginConn;
            SqlConnection Cnn;
            DataTable dt;
            int i;
            object objLogInfo;
            DOMDocument myInputDom;
            string strAccountID;
            string strOperator;
            string AuditType;
            string InputID;
            IXMLDOMElement myDOMEl_Root;
            string strSQLAdd;
            IXMLDOMElement myDOMEl_Row2;
            DOMDocument LogInfoDom = null;

            try
            {
                myInputDom = new DOMDocumentClass();
                Cnn = new SqlConnection();
                // The login helper is created by ProgID at run time; its getConn_NET member turns
                // the login XML into a connection string.
                objLogInfo = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                LogInfoDom = new DOMDocumentClass();

                // If inXML is not well-formed XML, nothing touches the database and control falls
                // through to the error path after this block, carrying a parameter-error message
                // in strError.
                if (myInputDom.loadXML(Conversions.ToString(inXML)) == false)
                {
                    strError = "传入的参数错误！";
                }
                else
                {
                    LogInfoDom.loadXML(UserInfo);
                    // Late-bound call with ByRef semantics. After the call, a true entry in
                    // connCopyBack means the helper received that argument by reference, so
                    // argument 0 (UserInfo) and argument 3 (ErrDesc) are copied back into the
                    // locals.
                    object[] connArgs = new object[] { UserInfo, "", "", ErrDesc };
                    bool[] connCopyBack = new bool[] { true, false, false, true };
                    object connResult = NewLateBinding.LateGet(objLogInfo, null, "getConn_NET", connArgs, null, null, connCopyBack);
                    if (connCopyBack[0])
                    {
                        UserInfo = Conversions.ToString(connArgs[0]);
                    }
                    if (connCopyBack[3])
                    {
                        ErrDesc = connArgs[3];
                    }
                    LoginConn = Conversions.ToString(connResult);
                    // Every statement below runs on this one opened connection.
                    Cnn = UDataProvider.GetConnection(LoginConn);
                    UDataProvider.OpenConnection(ref Cnn);
                    // The operator name goes into fchrAuditer and the audit log. The uid attribute
                    // serves as the operator ID that is matched against DataRight.fchrOperatorID
                    // further down.
                    strOperator = Conversions.ToString(LogInfoDom.documentElement.getAttribute("name"));
                    strAccountID = Conversions.ToString(LogInfoDom.documentElement.getAttribute("uid"));
                    myDOMEl_Root = myInputDom.documentElement;
                    // Expects a Receipt child of the root carrying ReceiptID, a comma-separated
                    // list of promotion IDs, and AuditType. A missing Receipt element makes
                    // getAttribute throw and sends control to the catch.
                    myDOMEl_Row2 = (IXMLDOMElement)myDOMEl_Root.selectSingleNode("Receipt");
                    InputID = Conversions.ToString(myDOMEl_Row2.getAttribute("ReceiptID"));
                    AuditType = Conversions.ToString(myDOMEl_Row2.getAttribute("AuditType"));
                    myDOMEl_Root=null;
                    // Log type written to RechargePromotionPloyLog: 5 when AuditType is "0", and 4
                    // for any other value.
                    string logType = Conversions.ToString(4);
                    if (Operators.CompareString(AuditType,"0",false)==0)
                    {
                        logType = Conversions.ToString(5);
                    }

                    // Doubles single quotes and turns the ID list into a quoted SQL IN list, so
                    // a,b becomes 'a','b'.
                    if (Operators.CompareString(InputID, "", false) != 0)
                    {
                        InputID = "'"+SqlText(InputID).Replace(",","','")+"'";
                    }

                    // #t holds the requested promotions that are still eligible, and #errt
                    // collects one message per rejected promotion. #rightDis compares how many
                    // stores each promotion is distributed to with how many of those the operator
                    // has rights on. A row leaves #t as soon as it gets an error, so every later
                    // check and the final update see only survivors.
                    strSQLAdd="  create table #t(fchrRechargePloyID uniqueidentifier,fchrRechargeCode nvarchar(50),fchrRechargeName nvarchar(50),ftinAudit int)" +
                        "  create table #errt(fchrRechargePloyID uniqueidentifier,fchrError varchar(200))\r\n";

                    strSQLAdd+=" create table #rightDis(fchrQuoteID uniqueidentifier,DistributeStoreNum int, DataRightNum int) ";  //加上对分配门店的权限控制审核
                        
                        //生成一张表获取范围内的ID及需要的信息
                        strSQLAdd+=" insert into #t select  fchrRechargePloyID,fchrRechargeCode,fchrRechargeName,ftinAudit from RechargePromotionPloy  with(nolock) WHERE fchrRechargePloyID in ("+InputID+")";

                        // The audit path rejects records in this order: already audited, then no
                        // RechargePromotionPloyDetail rows, then no RetailPriceDistribute rows.
                        // Each delete against #errt removes the rejected IDs before the next check
                        // runs, so a record collects at most one of these messages.
                        if (Operators.CompareString(AuditType,"1",false)==0)
                        {
                            strSQLAdd+=" insert into #errt select #t.fchrRechargePloyID, '('+#t.fchrRechargeCode+')'+#t.fchrRechargeName +':已审核,不允许再次进行审核！'  from #t  where ftinAudit =1  \r\n";
                            strSQLAdd+="  delete from #t  where ftinAudit =1 ";

                            strSQLAdd+=" insert into #errt select #t.fchrRechargePloyID, '('+#t.fchrRechargeCode+')'+#t.fchrRechargeName +':表体行未设置完整，不允许审核'  from #t   left join RechargePromotionPloyDetail  rpd with(nolock) on #t.fchrRechargePloyID=rpd.fchrRechargePloyID where rpd.fchrRechargePloyID is null \r\n";

                            strSQLAdd+="  delete from #t  where fchrRechargePloyID in (select fchrRechargePloyID from #errt) ";

                            strSQLAdd+=" insert into #errt select #t.fchrRechargePloyID, '('+#t.fchrRechargeCode+')'+#t.fchrRechargeName +':没有分配促销门店，不允许审核'   from #t  left join RetailPriceDistribute  dd with(nolock) on #t.fchrRechargePloyID=dd.fchrQuoteID where dd.fchrQuoteID is null ";

                            strSQLAdd+="  delete from #t  where fchrRechargePloyID in (select fchrRechargePloyID from #errt) ";

                        }
                        else
                        {
                           // The cancel path only requires the record to be audited now; it checks
                           // neither detail rows nor distribution rows.
                           strSQLAdd+=" insert into #errt select #t.fchrRechargePloyID, '('+#t.fchrRechargeCode+')'+#t.fchrRechargeName +':未审核！'  from #t  where ftinAudit =0  \r\n";
                            strSQLAdd+="  delete from #t  where ftinAudit =0 ";
                        }

                    // DistributeStoreNum counts every RetailPriceDistribute row of each surviving
                    // promotion. DataRightNum starts at 0 and the update below raises it to the
                    // number of those rows whose fchrID appears in DataRight for this operator
                    // with data type '001'. If the operator has no matching rights, nothing is
                    // updated and the count stays 0. Example: a promotion distributed to 3 stores
                    // with rights on 2 gives 3 <> 2, so it is rejected.
                    strSQLAdd+=" insert into #rightDis (fchrQuoteID,DistributeStoreNum,DataRightNum)";
                    strSQLAdd+="SELECT fchrQuoteID, COUNT(0),0 FROM RetailPriceDistribute WITH (NOLOCK) ";
                    strSQLAdd+="inner join #t on #t.fchrRechargePloyID=fchrQuoteID group by fchrQuoteID ";

                    //查找有此单据对应分配门店权限的数量
                    strSQLAdd+=" update #rightDis set DataRightNum=a.DataRightNum from ( ";
                    strSQLAdd+=" SELECT fchrQuoteID,COUNT(0) as DataRightNum ";
                    strSQLAdd+=" FROM RetailPriceDistribute WITH (NOLOCK) ";
                    strSQLAdd+=" inner join #t on #t.fchrRechargePloyID=fchrQuoteID  where ";
                    strSQLAdd+=" fchrID IN  (SELECT fchrDataID FROM DataRight WITH (NOLOCK) ";
                    strSQLAdd+=" WHERE fchrDataType='001' AND fchrOperatorID='"+SqlText(strAccountID)+"') ";
                    strSQLAdd+=" group by fchrQuoteID ) a where #rightDis.fchrQuoteID=a.fchrQuoteID ";

                        // A record passes only when the operator has rights on every distributed
                        // store, that is, when both counts are equal. Promotions without
                        // distribution rows never enter #rightDis, so this check cannot reject
                        // them.
                        if (Operators.CompareString(AuditType,"1",false)==0)
                        {
                            strSQLAdd+=" insert into #errt select #t.fchrRechargePloyID, '('+#t.fchrRechargeCode+')'+#t.fchrRechargeName +':没有拥有此充值活动分配所有门店的权限，您无权审核'  from #t   where fchrRechargePloyID in (select fchrQuoteID from #rightDis where DistributeStoreNum<>DataRightNum) \r\n";

                            strSQLAdd+="  delete from #t  where  fchrRechargePloyID in (select fchrRechargePloyID from #errt) ";
                            // Sets the audit flag to AuditType, the audit date to now and the
                            // auditor to the operator name on the survivors. The cancel branch
                            // below writes AuditType too but clears the date and the auditor.
                            strSQLAdd +=" update RechargePromotionPloy set ftinAudit='" + SqlText(AuditType) + "',fdtmAuditDate=getdate(),fchrAuditer= '" + SqlText(strOperator) + "' where fchrRechargePloyID in (select fchrRechargePloyID from #t )";
                        }
                        else
                        {
                            strSQLAdd+=" insert into #errt select #t.fchrRechargePloyID, '('+#t.fchrRechargeCode+')'+#t.fchrRechargeName +':没有拥有此充值活动分配所有门店的权限，您无权取消审核'  from #t   where fchrRechargePloyID in (select fchrQuoteID from #rightDis where DistributeStoreNum<>DataRightNum) \r\n";

                            strSQLAdd+="  delete from #t  where fchrRechargePloyID in (select fchrRechargePloyID from #errt) ";
                            strSQLAdd+=" update RechargePromotionPloy set ftinAudit='" + SqlText(AuditType) + "',fdtmAuditDate=null,fchrAuditer= null  where fchrRechargePloyID in (select fchrRechargePloyID from #t)";
                        }
                        //在此处插入审核日志
                        strSQLAdd +=" insert into RechargePromotionPloyLog(fchrRechargePloyID,fdtmLastModifyTime,fchrOperator,fchrtype) select fchrRechargePloyID,getdate(),'" + SqlText(strOperator) + "','" + logType + "'from #t ";
                        //插入审核日志完成
                        strSQLAdd+=" drop table #t \r\n";

                        // Each survivor gets one RechargePromotionPloyLog row with the chosen log
                        // type before #t is dropped. This select of error texts is the only result
                        // set the batch returns.
                        strSQLAdd+=" select fchrError from  #errt \r\n";

                        strSQLAdd+=" drop table  #errt  drop table  #rightDis";
                    
                        dt = new DataTable();
                        // The whole batch goes through a single GetTable call on one connection,
                        // so the temp tables stay alive from creation to drop.
                        dt = UDataProvider.GetTable(Cnn, strSQLAdd);

                        // No error rows means every requested record was changed. Otherwise the
                        // messages are joined into ErrDesc one per line, so two rejected records
                        // give msg1\r\nmsg2\r\n.
                        if (dt.Rows.Count == 0)
                        {
                            strError = "";
                        }
                        else
                        {
                            for (i = 0; i <= dt.Rows.Count-1; i++)
                            {
                                strError = strError + dt.Rows[i]["fchrError"].ToString() + "\r\n";
                            }
                            ErrDesc = strError;
                        }
                        // The transaction is voted complete even when some records were rejected,
                        // so the accepted records commit.
                        SetComplete();
                        UDataProvider.CloseConnection(ref Cnn);
                        myInputDom = null;
                        return RechargePloyAuditRet;
                    }

                // Reached only when inXML failed to load, because the success path returns inside
                // the else block.
                Cnn=null;
                myInputDom = null;
                // On this path strError holds the parameter-error text, so ErrDesc receives that
                // text rather than the VB Err description.
                if (Operators.CompareString(Strings.Trim(strError), "", false) == 0)
                {
                    ErrDesc = Information.Err().Description;
                }
                else
                {
                    ErrDesc = strError;
                }
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strLogMsg = "充值活动审核失败！";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strLogMsg);
                SetAbort();
            }
            catch (Exception ex)
            {
                // SetProjectError loads the exception into the VB Err object, so Err().Description
                // below returns its message when no specific error text was collected.
                ProjectData.SetProjectError(ex);
                Cnn = null;
                myInputDom = null;
                if (Operators.CompareString(Strings.Trim(strError), "", false) == 0)
                {
                    ErrDesc = Information.Err().Description;
                }
                else
                {
                    ErrDesc = strError;
                }
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strLogMsg = "充值活动审核失败！";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strLogMsg);
                SetAbort();
                // Clears the VB Err state so it does not carry over into the next call on this
                // instance.
                ProjectData.ClearProjectError();
            }
            return RechargePloyAuditRet;
        }

        /// <summary>
        /// Rebuilds the CardsNOForVipConsumer summary row of each VIP consumer ID in the
        /// comma-separated list. The row holds the card count and a comma-joined list of the
        /// consumer's VIPCards codes in code order, and it is deleted when the consumer has no
        /// cards. Reads run one query per ID, but all writes are gathered into one batch and sent
        /// by a single ExecuteNonQuery at the end. An empty list returns before touching the
        /// database, and the return value is null in every case.
        /// </summary>
        private object UpdateVipCardsNOStringByVipConsumersIDs2(string strVipConsumersIDs, ref SqlConnection Cnn)
        {
            object UpdateVipCardsNOStringByVipConsumersIDs2Ret = null;
            Array sIDs;
            DataTable dtblTemp;
            int i;
            string sVipConsumerID;
            string strDataSet;
            string strVipCards;
            string strSQL;

            if (Operators.CompareString(strVipConsumersIDs, "", false) == 0)
            {
                return UpdateVipCardsNOStringByVipConsumersIDs2Ret;
            }
            sIDs = Strings.Split(strVipConsumersIDs, ",", -1, CompareMethod.Binary);
            // Every listed consumer gets its fdtmLastModifyTime refreshed, whether or not its card
            // summary changes.
            strDataSet = "update VipConsumer set fdtmLastModifyTime = getDate() where fchrvipconsumerid in ('" + Strings.Replace(SqlText(strVipConsumersIDs), ",", "','", 1, -1, CompareMethod.Binary) + "') \r\n";
            
            IEnumerator enumerator = null;
            try 
            {
                enumerator = sIDs.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    sVipConsumerID = SqlText(Conversions.ToString(enumerator.Current));
                    // Ordering by code keeps the joined list stable, so the same set of cards
                    // always produces the same fchrVipCards text.
                    strSQL = "select fnarVIPCardCode from VIPCards with(nolock) where fchrvipconsumerid = '" + sVipConsumerID + "' order by fnarVIPCardCode";
                    dtblTemp = UDataProvider.GetTable(Cnn, strSQL);
                    if (dtblTemp.Rows.Count > 0)
                    {
                        strVipCards = "";
                        for (i = 0; i <= dtblTemp.Rows.Count - 1; i++)
                        {
                            // Example: codes C01 and C02 build C01,C02, here; the trailing comma
                            // is cut below, giving a count of 2 and the list C01,C02.
                            strVipCards = strVipCards + dtblTemp.Rows[i]["fnarVIPCardCode"].ToString() + ",";
                        }
                        if (Operators.CompareString(strVipCards, "", false) != 0)
                        {
                            strVipCards = SqlText(Strings.Left(strVipCards, Strings.Len(strVipCards) - 1));
                            // Upsert: the row is inserted when the consumer has no summary row
                            // yet, otherwise its count and list are updated in place.
                            strDataSet = strDataSet + "if not exists(select fchrVipConsumerID from CardsNOForVipConsumer with(nolock) where fchrVipConsumerID='" + sVipConsumerID + "') \r\n";
                            strDataSet = strDataSet + "insert into CardsNOForVipConsumer \r\n";
                            strDataSet = strDataSet + "values('" + sVipConsumerID + "'," + Conversions.ToString(dtblTemp.Rows.Count) + ",'" + strVipCards + "') \r\n";
                            strDataSet = strDataSet + "else \r\n";
                            strDataSet = strDataSet + "update CardsNOForVipConsumer set fintVipCardsNum=" + Conversions.ToString(dtblTemp.Rows.Count) + ", fchrVipCards='" + strVipCards + "' where fchrVipConsumerID='" + sVipConsumerID + "' \r\n";
                        }
                    }
                    else
                    {
                        // With no cards left, the summary row is removed rather than stored with a
                        // zero count.
                        strDataSet = strDataSet + "delete from CardsNOForVipConsumer where fchrVipConsumerID='" + sVipConsumerID + "' \r\n";
                    }
                }
            }
            finally 
            {
                // Does what a foreach over the Array does: the enumerator is disposed if it
                // supports IDisposable, even when a query throws.
                if (enumerator is IDisposable)
                {
                    (enumerator as IDisposable).Dispose();
                }
            }
            // This method has no catch, so an SQL error here propagates to the caller.
            UDataProvider.ExecuteNonQuery(Cnn, strDataSet);
            return UpdateVipCardsNOStringByVipConsumersIDs2Ret;
        }

        /// <summary>
        /// Builds the integrity digest stored in fchrCryString. It takes the MD5 of the ASCII bytes
        /// of the input, reads the 16 hash bytes back as ASCII text, and Base64-encodes that text
        /// through the default encoding. ASCII decoding turns each hash byte at or above 0x80 into
        /// '?', and non-ASCII input characters also become '?' before hashing. The 16 characters
        /// give 16 bytes, so the result is always 24 Base64 characters. SetCrystring, CheckAmount
        /// and BatchGenStoredCard all depend on this exact chain, so changing any step makes
        /// existing fchrCryString values stop matching.
        /// </summary>
        private string crystring(string instring)
        {
            string crystringRet = null;
            byte[] PMD5;
            string strMD5;
            MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
            byte[] unicode = new System.Text.ASCIIEncoding().GetBytes(instring);
            PMD5 = md5.ComputeHash(unicode);
            strMD5 = new System.Text.ASCIIEncoding().GetString(PMD5);
            crystringRet = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(strMD5));
            return crystringRet;
        }

        /// <summary>
        /// Doubles single quotes so a value can sit inside a '...' literal in the concatenated SQL;
        /// O'Neil becomes O''Neil. A null stays null, and concatenating null into the SQL text adds
        /// nothing.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Recomputes the two integrity columns of the active card (fbitNoused = 0) with code sCode
        /// from its current flotAmount. fchrDESString gets Encrypt of the amount text, and
        /// fchrCryString gets crystring of the upper-case code, account ID and amount. It has to
        /// run after any change to flotAmount, which is why SetAbortCardAmount calls it for each
        /// reversed record. When no active card matches, ErrDesc receives a localized not-found
        /// message and the transaction is voted to abort. The return value is always null.
        /// </summary>
        private object SetCrystring(SqlConnection conn, string sCode, ref object ErrDesc, string LanguageType)
        {
            object SetCrystringRet = null;
            DataTable dt;
            string strError;
            double Amount;
            string strMsg;
            string strMD5;
            string strDES;
            string AccountID;
            string strSQL;
            ProjectData.ClearProjectError();

            try
            {
                strSQL = "select fchrStoredCardCode,fchrAccountID,flotAmount from StoredCard with(nolock) where fchrStoredCardCode ='" + SqlText(sCode) + "' and fbitNoused = 0";
                dt = UDataProvider.GetTable(conn, strSQL);
                if (dt.Rows.Count == 0)
                {
                    // Looks up the text for this resource key in language LanguageType through the
                    // late-bound getms object; argument 0 is copied back if the helper took it by
                    // reference.
                    object[] msgArgs = new object[] { LanguageType, "RES_STR_MESSAGE_ClsStoredCard_002" };
                    bool[] msgCopyBack = new bool[] { true, false };
                    object msgResult = NewLateBinding.LateGet(this.getms, null, "GetLangeMessage", msgArgs, null, null, msgCopyBack);
                    if (msgCopyBack[0])
                    {
                        LanguageType = Conversions.ToString(msgArgs[0]);
                    }
                    strError = Conversions.ToString(msgResult);
                    if (Information.IsDBNull(strError)) strError = "储值卡数据不存在，请与系统管理员联系！";
                    ErrDesc = strError;
                }
                else
                {
                    // The amount is parsed and turned back into text through VB conversion, so
                    // trailing zeros are not kept (100.50 becomes 100.5). CheckAmount formats the
                    // amount the same way, which the digests need in order to match.
                    Amount = Conversions.ToDouble(dt.Rows[0]["flotAmount"].ToString());
                    strMsg = Conversions.ToString(Amount);
                    strDES = Encrypt(strMsg, desKey);
                    AccountID = dt.Rows[0]["fchrAccountID"].ToString().ToUpper();
                    // A 36-character account ID, the length of a hyphenated GUID string, is
                    // wrapped in braces before hashing. CheckAmount and BatchGenStoredCard apply
                    // the same rule, and all three must agree for digests to match. Example: code
                    // sc01, a 36-character account X and amount 100 give the message SC01{X}100.
                    if (AccountID.Length == 36)
                    {
                        AccountID = "{" + AccountID + "}";
                    }
                    strMsg = dt.Rows[0]["fchrStoredCardCode"].ToString().ToUpper() + AccountID + strMsg;
                    strMD5 = crystring(strMsg);
                    strSQL = "update StoredCard set fchrDESString='" + strDES + "',fchrCryString='" + strMD5 + "' where fchrStoredCardCode ='" + SqlText(sCode) + "'  and fbitNoused = 0";
                    UDataProvider.ExecuteNonQuery(conn, strSQL);
                    // Success returns here after voting complete, so the lines below run only when
                    // no active card was found.
                    SetComplete();
                    return SetCrystringRet;
                }
                // ErrDesc normally already holds the not-found text, so only an empty ErrDesc is
                // replaced with the Err description.
                if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                {
                    ErrDesc = Information.Err().Description;
                }
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strProcedureName = "SaveReceipt Function";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strProcedureName);
                // Votes abort on this object's context. A later SetComplete by the same object
                // before its outer call returns sets the vote again and replaces this one.
                SetAbort();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                {
                    ErrDesc = Information.Err().Description;
                }
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strProcedureName = "SaveReceipt Function";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strProcedureName);
                SetAbort();
                ProjectData.ClearProjectError();
            }
            return SetCrystringRet;
        }

        /// <summary>
        /// Opens a connection from connstring, clears ErrDesc and hands the input XML to
        /// setCardAmountNew on that connection, returning its result as a string. On success the
        /// connection is closed and the transaction voted complete. On any exception the connection
        /// is closed, ErrDesc gets the exception message if it is still empty, the transaction is
        /// voted to abort and an empty string is returned.
        /// </summary>
        public object setCardAmount(string connstring, object strInxml, ref object ErrDesc)
        {
            object setCardAmountRet = null;
            ProjectData.ClearProjectError();
            SqlConnection Cnn = null;
            string strOutxml;
            try
            {
                Cnn = new SqlConnection();
                Cnn = UDataProvider.GetConnection(connstring);
                UDataProvider.OpenConnection(ref Cnn);
                // Reset so that a non-empty ErrDesc afterward can only come from setCardAmountNew,
                // which lets the catch tell whether a specific message already exists.
                ErrDesc = "";

                // GetObjectValue hands the callee a copy when strInxml is a boxed value type, so
                // the caller's boxed instance is not shared.
                strOutxml = Conversions.ToString(this.setCardAmountNew(Cnn, RuntimeHelpers.GetObjectValue(strInxml), ref ErrDesc));

                UDataProvider.CloseConnection(ref Cnn);
                Cnn = null;
                SetComplete();
                setCardAmountRet = strOutxml;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                UDataProvider.CloseConnection(ref Cnn);
                Cnn = null;
                if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                {
                    ErrDesc = Information.Err().Description;
                }
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strProcedureName = "setCardAmount Function";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strProcedureName);
                SetAbort();
                setCardAmountRet = "";
                ProjectData.ClearProjectError();
            }
            return setCardAmountRet;
        }

        /// <summary>
        /// Follows the same open, delegate, close and vote sequence as setCardAmount, but delegates
        /// to setCardAmountTaldaVelLog; an exception votes abort and returns an empty string.
        /// </summary>
        public object setCardAmountlog(string connstring, object strInxml, ref object ErrDesc)
        {
            object setCardAmountlogRet = null;
            ProjectData.ClearProjectError();
            SqlConnection Cnn = null;
            string strOutxml;
            try
            {
                Cnn = new SqlConnection();
                Cnn = UDataProvider.GetConnection(connstring);
                UDataProvider.OpenConnection(ref Cnn);
                ErrDesc = "";

                strOutxml = Conversions.ToString(this.setCardAmountTaldaVelLog(Cnn, RuntimeHelpers.GetObjectValue(strInxml), ref ErrDesc));

                UDataProvider.CloseConnection(ref Cnn);
                Cnn = null;
                SetComplete();
                setCardAmountlogRet = strOutxml;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                UDataProvider.CloseConnection(ref Cnn);
                Cnn = null;
                if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                {
                    ErrDesc = Information.Err().Description;
                }
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strProcedureName = "setCardAmountlog Function";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strProcedureName);
                SetAbort();
                setCardAmountlogRet = "";
                ProjectData.ClearProjectError();
            }
            return setCardAmountlogRet;
        }

        /// <summary>
        /// Reverses the stored-card effects of the gathering voucher detail lines named in the
        /// filter. Each StoredCardRecord for those lines is undone on its card according to
        /// fintType, the card's integrity columns are recomputed, and the records and operating
        /// logs for those lines are deleted. Input is a data/Filter XML, optionally wrapped in
        /// Root, with MyFilter entries for fchrGatheringVouchDetailID (comma-separated) and
        /// Language. The result is null on success and an empty string after an exception.
        /// </summary>
        public object SetAbortCardAmount(string connstring, object strInxml, ref object ErrDesc)
        {
            object SetAbortCardAmountRet = null;
            ProjectData.ClearProjectError();
            SqlConnection Cnn = null;
            DataTable dt;
            double Amount;
            double lotDiscount;
            int i;
            string strSQL;
            string strMfchrGatheringVouchDetailID;
            DOMDocument myInputDom;
            IXMLDOMElement myDOMEl_Row;
            string myStrLang;

            try
            {
                Cnn = new SqlConnection();
                myInputDom = new DOMDocumentClass();
                myInputDom.loadXML(Conversions.ToString(strInxml));
                //判断是否是Root模式
                if ((strInxml.ToString().IndexOf("<Root>") >= 0))
                {
                    // With a Root wrapper, the data element is reloaded as the whole document so
                    // the XPath expressions below, which start at data, work for both input
                    // shapes.
                    myDOMEl_Row = (IXMLDOMElement)myInputDom.selectSingleNode("Root/data");
                    myInputDom.loadXML(myDOMEl_Row.xml);
                }
                myDOMEl_Row = (IXMLDOMElement)myInputDom.selectSingleNode("data/Filter/MyFilter[@Field='fchrGatheringVouchDetailID']");
                // A missing filter leaves the ID list empty; quotes in a present value are doubled
                // before it is embedded in SQL.
                if (myDOMEl_Row == null)
                {
                    strMfchrGatheringVouchDetailID = "";
                }
                else
                {
                    strMfchrGatheringVouchDetailID = SqlText(Conversions.ToString(myDOMEl_Row.getAttribute("Value")));
                }

                myDOMEl_Row = (IXMLDOMElement)myInputDom.selectSingleNode("data/Filter/MyFilter[@Field='Language']");
                if (myDOMEl_Row == null)
                {
                    // The language defaults to zh-CN and only affects the not-found message that
                    // SetCrystring may write into ErrDesc.
                    myStrLang = "zh-CN";
                }
                else
                {
                    myStrLang = Conversions.ToString(myDOMEl_Row.getAttribute("Value"));
                }

                Cnn = UDataProvider.GetConnection(connstring);
                UDataProvider.OpenConnection(ref Cnn);

                // Comma-separated IDs become a quoted IN list, so d1,d2 becomes 'd1','d2'. Each
                // record carries its type, the amount and discount it recorded, and the card code
                // that SetCrystring needs.
                strSQL = "select  a.fchrStoredCardID,a.fintType,a.flotCurrentAmount,b.fchrStoredCardCode,a.flotUseDiscount from StoredCardRecord a with(nolock) inner join  StoredCard b  with(nolock) on a.fchrstoredcardid = b.fchrstoredcardid where a.fchrGatheringVouchDetailID in ('" + strMfchrGatheringVouchDetailID.Replace(",", "','") + "')";

                UDataProvider.OpenConnection(ref Cnn);
                dt = UDataProvider.GetTable(Cnn, strSQL);

                if (dt.Rows.Count > 0)
                {
                    for (i = 0; i <= dt.Rows.Count - 1; i++)
                    {
                        string fintyoe = Conversions.ToString(dt.Rows[i]["fintType"]);
                        string strSCID = SqlText(dt.Rows[i]["fchrStoredCardID"].ToString());
                        Amount = Conversions.ToDouble(dt.Rows[i]["flotCurrentAmount"].ToString());
                        // A SQL NULL comes back as DBNull.Value rather than null, and its ToString
                        // is empty, so a NULL discount is caught by the empty-string test below
                        // and treated as 0.
                        if (dt.Rows[i]["flotUseDiscount"] == null)
                        {
                            lotDiscount = 0;
                        }
                        else
                        {
                            if (Operators.CompareString(dt.Rows[i]["flotUseDiscount"].ToString(), "", false) == 0)
                            {
                                lotDiscount = 0;
                            }
                            else
                            {
                                lotDiscount = Conversions.ToDouble(dt.Rows[i]["flotUseDiscount"].ToString());
                            }
                        }
                        var CardCode = Conversions.ToString(dt.Rows[i]["fchrStoredCardCode"]);
                        //充值或余额操作
						if (Conversions.ToDouble(fintyoe) == 1.0 | Conversions.ToDouble(fintyoe) == 3.0)
                        {
                            // For types 1 and 3 the recorded amount and discount are subtracted
                            // from the card, and for type 2 they are added back. Example: a type 1
                            // record with amount 50 and discount 5 lowers flotAmount by 50 and
                            // flotDiscount by 5.
                            strSQL = "update storedcard set flotAmount=flotamount - " + Conversions.ToString(Amount) + ",flotDiscount=flotDiscount - " + Conversions.ToString(lotDiscount) + " where fchrStoredCardID ='" + strSCID + "'";
                            UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                        }
                        else if (Conversions.ToDouble(fintyoe) == 2.0)
                        {
                            strSQL = "update storedcard set flotAmount=flotamount + " + Conversions.ToString(Amount) + ",flotDiscount=flotDiscount + " + Conversions.ToString(lotDiscount) + " where fchrStoredCardID ='" + strSCID + "'";
                            UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                        }
                        else if (Conversions.ToDouble(fintyoe) == 19.0 | Conversions.ToDouble(fintyoe) == 17.0)
                        {
                            //撤销卡挂失、撤销卡证实
                            strSQL = "update storedcard set fintState=0  where fchrStoredCardID ='" + strSCID + "'";
                            // Types 19 and 17 only reset the card state to 0 and leave the balance
                            // untouched.
                            UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                        }
                        else if (Conversions.ToDouble(fintyoe) == 22.0)
                        {
                            //撤销卡绑定
                            strSQL = "update storedcard set fbitUE=0 , fchrCustomerPhone=NULL,fchrCustomerCode=NULL,fchrCustomerName=NULL where fchrStoredCardID ='" + strSCID + "'";
                            // Type 22 clears the customer fields on the card, detaches its
                            // VIPCards row and reruns dt_RM_VipConsumerCardCodes, all in one
                            // batch. @fchrvipID is read before the link is cleared, so the
                            // procedure still receives the consumer the card belonged to.
                            strSQL = strSQL + "  declare @fchrvipID VARCHAR(50) select @fchrvipID=fchrVIPConsumerID FROM vipcards with(nolock) where fchrStoredCardID ='" + strSCID + "'";
                            strSQL = strSQL + "  UPDATE vipcards set fchrVIPConsumerID=null  where fchrStoredCardID ='" + strSCID + "'";
                            strSQL = strSQL + "  EXEC dt_RM_VipConsumerCardCodes  @fchrvipID ";
                            UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                        }
                        // Runs for every record whatever its type, so fchrDESString and
                        // fchrCryString follow the new flotAmount. If the code has no active card,
                        // it writes a not-found message into ErrDesc and votes abort; the final
                        // SetComplete below then sets the vote again.
                        SetCrystring(Cnn, CardCode, ref ErrDesc, myStrLang);
                    }
                }
                // Deletes the StoredCardRecord and StoredCardOperatingLog rows of the listed
                // detail lines after every record has been reversed, so a repeated call finds no
                // records and changes no balances.
                strSQL = "delete from  StoredCardRecord  where fchrGatheringVouchDetailID in ('" + strMfchrGatheringVouchDetailID.Replace(",", "','") + "');delete from  StoredCardOperatingLog  where fchrGatheringVouchDetailID in ('" + strMfchrGatheringVouchDetailID.Replace(",", "','") + "');";
                strSQL = strSQL + " insert into StoredCardOperatingLog (fchrStoredCardID,fdtmOperatingDate,ftinType,fchrOperater,fchrNewStoredCardID,fchrGatheringVouchDetailID) select fchrStoredCardID ,getdate(),8,null,null,fchrGatheringVouchDetailID from  StoredCardRecord with(nolock) where fchrGatheringVouchDetailID in ('" + strMfchrGatheringVouchDetailID.Replace(",", "','") + "');";
                UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                UDataProvider.CloseConnection(ref Cnn);
                Cnn = null;
                myInputDom = null;
                myDOMEl_Row = null;
                // The transaction is voted complete only after all updates on this connection. An
                // exception anywhere above instead closes the connection, votes abort and returns
                // an empty string.
                SetComplete();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                UDataProvider.CloseConnection(ref Cnn);
                Cnn = null;
                myInputDom = null;
                myDOMEl_Row = null;
                // Keeps a not-found message already written by SetCrystring; only an empty ErrDesc
                // gets the exception text.
                if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                {
                    ErrDesc = Information.Err().Description;
                }
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strProcedureName = "SetAbortCardAmount Function";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strProcedureName);
                SetAbort();
                SetAbortCardAmountRet = "";
                ProjectData.ClearProjectError();
            }
            return SetAbortCardAmountRet;
        }

        /// <summary>
        /// Returns true when store strStoreID is defined under one of the accounts that
        /// storedcardOrg lists for the active card with code strCode. An empty or null code or
        /// store returns false without a query, because VB string comparison treats null as empty.
        /// An exception is reported through RaiseError and also yields false, and no transaction
        /// vote is cast.
        /// </summary>
        private bool CheckOrg(SqlConnection Conn, string strCode, string strStoreID)
        {
            bool CheckOrgRet = false;
            ProjectData.ClearProjectError();
            try
            {
                string strSQL;
                DataTable dt;
                if (Operators.CompareString(strCode, "", false) == 0 | Operators.CompareString(strStoreID, "", false) == 0)
                {
                    CheckOrgRet = false;
                    return CheckOrgRet;
                }
                strSQL = "select fchrStoreDefineID from storedefine where fchrAccountID in (select a.fchrAccountID from storedcardOrg a inner join storedcard b on a.fchrStoredCardID = b.fchrStoredCardID where b.fchrStoredCardCode ='" + SqlText(strCode) + "'  and b.fbitNoused = 0) and fchrStoreDefineID ='" + SqlText(strStoreID) + "'";
                UDataProvider.OpenConnection(ref Conn);
                dt = UDataProvider.GetTable(Conn, strSQL);
                if (dt.Rows.Count > 0)
                {
                    CheckOrgRet = true;
                    return CheckOrgRet;
                }
                CheckOrgRet = false;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strProcedureName = "CheckOrg Function";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strProcedureName);
                ProjectData.ClearProjectError();
            }
            return CheckOrgRet;
        }

        /// <summary>
        /// Checks that a card's stored fchrCryString still equals a digest recomputed from its
        /// current code, account and flotAmount, built exactly as SetCrystring builds it. A balance
        /// changed without a following SetCrystring makes this return false. The result is false
        /// for an empty ID, an unknown card, a mismatch or an exception, and true only on an exact,
        /// case-sensitive match.
        /// </summary>
        private bool CheckAmount(SqlConnection Conn, string sStoredCardID)
        {
            bool CheckAmountRet = false;
            ProjectData.ClearProjectError();
            try
            {
                string strSQL;
                DataTable dt;
                double Amount;
                string strMsg;
                string strCry;
                string AccountID;

                if (Operators.CompareString(sStoredCardID, "", false) == 0)
                {
                    CheckAmountRet = false;
                    return CheckAmountRet;
                }
                // Reads by card ID without the fbitNoused filter, so a card marked as no longer
                // used is still checked.
                strSQL = "select fchrCryString,fchrStoredCardCode,fchrAccountID,flotAmount from StoredCard where fchrStoredCardID ='" + SqlText(sStoredCardID) + "'";
                dt = UDataProvider.GetTable(Conn, strSQL);
                if (dt.Rows.Count == 0)
                {
                    CheckAmountRet = false;
                    return CheckAmountRet;
                }
                Amount = Conversions.ToDouble(dt.Rows[0]["flotAmount"].ToString());
                strMsg = Conversions.ToString(Amount);
                AccountID = dt.Rows[0]["fchrAccountID"].ToString().ToUpper();
                if (AccountID.Length == 36)
                {
                    AccountID = "{" + AccountID + "}";
                }
                // Same message layout as SetCrystring: upper-case code, then the account ID
                // upper-cased and braced when it has 36 characters, then the amount text. For
                // example, code ab1 and amount 20 give AB1{...}20.
                strMsg = dt.Rows[0]["fchrStoredCardCode"].ToString().ToUpper() + AccountID + strMsg;
                strCry = crystring(strMsg);
                if (Operators.CompareString(dt.Rows[0]["fchrCryString"].ToString(), strCry, false) != 0)
                {
                    CheckAmountRet = false;
                    return CheckAmountRet;
                }
                CheckAmountRet = true;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strProcedureName = "CheckAmount Function";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strProcedureName);
                ProjectData.ClearProjectError();
            }
            return CheckAmountRet;
        }
        /// <summary>
        /// Resolves the active card (fbitNoused = 0) with this code to its ID and delegates to
        /// CheckAmount. An empty code or a code with no active card returns false without computing
        /// a digest.
        /// </summary>
        private bool CheckAmountByCode(SqlConnection Conn, string sStoredCardCode)
        {
            bool CheckAmountByCodeRet = false;
            ProjectData.ClearProjectError();
            try
            {
                string strSQL;
                DataTable dt;
                string sStoredCardID;

                if (Operators.CompareString(sStoredCardCode, "", false) == 0)
                {
                    CheckAmountByCodeRet = false;
                    return CheckAmountByCodeRet;
                }
                strSQL = "select fchrStoredCardID from storedcard where fchrStoredCardCode ='" + SqlText(sStoredCardCode) + "'  and fbitNoused = 0";
                dt = UDataProvider.GetTable(Conn, strSQL);
                if (dt.Rows.Count == 0)
                {
                    CheckAmountByCodeRet = false;
                    return CheckAmountByCodeRet;
                }
                sStoredCardID = dt.Rows[0]["fchrStoredCardID"].ToString().ToUpper();
                CheckAmountByCodeRet = this.CheckAmount(Conn, sStoredCardID);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strProcedureName = "CheckAmount Function";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strProcedureName);
                ProjectData.ClearProjectError();
            }
            return CheckAmountByCodeRet;
        }
        /// <summary>
        /// Decides whether a card may be used at store sStoreID, and an empty or null store always
        /// passes. A store list shorter than 1000 characters is searched in memory as a
        /// case-insensitive substring, so list S1,S2 and store s2 pass. A longer list is not
        /// searched; the StoredCardApply table is queried for the card and store pair instead.
        /// Exceptions, including a null sStoreIDS, are reported through RaiseError and return
        /// false.
        /// </summary>
        private bool CheckStoredCardApply(SqlConnection Conn, string sStoredCardID, string sStoreID, string sStoreIDS)
        {
            bool CheckStoredCardApplyRet = false;
            ProjectData.ClearProjectError();
            try
            {
                if (Operators.CompareString(sStoreID, "", false) == 0)
                {
                    CheckStoredCardApplyRet = true;
                    return CheckStoredCardApplyRet;
                }
                if (sStoreIDS.Length < 1000)
                {
                    if (sStoreIDS.ToLower().IndexOf(sStoreID.ToLower()) < 0)
                    {
                        CheckStoredCardApplyRet = false;
                        return CheckStoredCardApplyRet;
                    }
                    CheckStoredCardApplyRet = true;
                    return CheckStoredCardApplyRet;
                }

                string strSQL;
                DataTable dt;
                strSQL = "select fchrStoredCardID from StoredCardApply with(nolock) where fchrStoredCardID ='" + SqlText(sStoredCardID) + "'  and fchrStoreDefineID = '" + SqlText(sStoreID) + "' ";
                dt = UDataProvider.GetTable(Conn, strSQL);
                if (dt.Rows.Count == 0)
                {
                    CheckStoredCardApplyRet = false;
                    return CheckStoredCardApplyRet;
                }
                CheckStoredCardApplyRet = true;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strProcedureName = "CheckStoredCardApply Function";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strProcedureName);
                ProjectData.ClearProjectError();
            }
            return CheckStoredCardApplyRet;
        }

        /// <summary>
        /// Adds a card scope to the store-organisation check. Once the same storedefine test
        /// passes, an empty strSCID returns true; otherwise the active card's fchrSCID must be
        /// empty or equal to strSCID. The result is false when the organisation test fails, the
        /// second query finds no card, the scope differs or an exception occurs. Example: a card
        /// whose fchrSCID is A gives true for strSCID A and false for B.
        /// </summary>
        private bool CheckOrg(SqlConnection Conn, string strCode, string strStoreID, string strSCID)
        {
            bool CheckOrgRet = false;
            ProjectData.ClearProjectError();
            try
            {
                string strSQL;
                DataTable dt;
                if (Operators.CompareString(strCode, "", false) == 0 | Operators.CompareString(strStoreID, "", false) == 0)
                {
                    CheckOrgRet = false;
                    return CheckOrgRet;
                }
                strSQL = "select fchrStoreDefineID from storedefine where fchrAccountID in (select a.fchrAccountID from storedcardOrg a inner join storedcard b on a.fchrStoredCardID = b.fchrStoredCardID where b.fchrStoredCardCode ='" + SqlText(strCode) + "'  and b.fbitNoused = 0) and fchrStoreDefineID ='" + SqlText(strStoreID) + "'";
                UDataProvider.OpenConnection(ref Conn);
                if (UDataProvider.GetTable(Conn, strSQL).Rows.Count > 0)
                {
                    if (Operators.CompareString(strSCID, "", false) == 0)
                    {
                        CheckOrgRet = true;
                        return CheckOrgRet;
                    }
                    strSQL = "select fchrSCID from storedCard where fchrStoredCardCode ='" + SqlText(strCode) + "' and fbitNoUsed=0 ";
                    dt = UDataProvider.GetTable(Conn, strSQL);
                    if (dt.Rows.Count != 0)
                    {
                        // An empty fchrSCID on the card means the card carries no scope, so any
                        // requested scope passes.
                        if (Operators.CompareString(dt.Rows[0]["fchrSCID"].ToString(), "", false) == 0)
                        {
                            CheckOrgRet = true;
                            return CheckOrgRet;
                        }
                        if ((Operators.CompareString(dt.Rows[0]["fchrSCID"].ToString(), strSCID, false) == 0))
                        {
                            CheckOrgRet = true;
                            return CheckOrgRet;
                        }
                        CheckOrgRet = false;
                        return CheckOrgRet;
                    }
                }
                else
                {
                    CheckOrgRet = false;
                    return CheckOrgRet;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strProcedureName = "CheckOrg Function";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strProcedureName);
                ProjectData.ClearProjectError();
            }
            return CheckOrgRet;
        }

        /// <summary>
        /// Generates a range of stored cards from the root attributes of inXML. It calls the card
        /// batch-generation procedure, then dt_RM_VIPCardBatchGen when the account's
        /// StoredCardAsVIPCard setting is 1. Every StoredCard row with fchrCryString '001' then
        /// gets its digest, DES balance, encrypted password and a shared batch ID, is bulk-copied
        /// into StoredCardBatchGen and passed to dt_RM_StoredCardBatchGenAfter. OutXML reports how
        /// many requested codes already existed and which ones. The return value is always null.
        /// </summary>
        public object BatchGenStoredCard(string UserInfo, object inXML, ref object OutXML, ref object ErrDesc)
        {
            Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            string strError = "";
            SqlConnection Cnn = new SqlConnection();
            try
            {
                string strMainID;
                SqlBulkCopy myCopy;
                DataTable dt;
                DateTime dtmInvalidDate;
                double Amount;
                string strMsg;
                string strCryMsg;
                string strCry;
                string strDES;
                MD5CryptoServiceProvider md5;
                string strPassword;
                string strAccountID;
                SqlParameter[] myParam;
                string strIsNo;
                DOMDocument myInputDom;
                IXMLDOMElement myDOMEl_Root;
                SqlParameter[] myParam2;
                SqlParameter[] myParamAfter;
                string strsql;
                int i;
                #region 定义返回信息结构------------------------Structure InputMessage------------------
                InputMessage Msg;
                object objLogInfo;

                Cnn = new SqlConnection();
                myInputDom = new DOMDocumentClass();
                objLogInfo = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                myParam = new SqlParameter[19];
                myParam2 = new SqlParameter[14];

                myParamAfter = new SqlParameter[2];
                myInputDom.loadXML(Conversions.ToString(inXML));
                myDOMEl_Root = myInputDom.documentElement;
                strError = "";
                #endregion

                string strOperator = this.getUserName(UserInfo);
                string LoginConn;
                // Same late-bound connection lookup as in RechargePloyAudit; the helper may write
                // a message into ErrDesc, which is checked just below.
                object[] connArgs = new object[] { UserInfo, "", "", ErrDesc };
                bool[] connCopyBack = new bool[] { true, false, false, true };
                object connResult = NewLateBinding.LateGet(objLogInfo, null, "getConn_NET", connArgs, null, null, connCopyBack);
                if (connCopyBack[0])
                {
                    UserInfo = Conversions.ToString(connArgs[0]);
                }
                if (connCopyBack[3])
                {
                    ErrDesc = connArgs[3];
                }
                LoginConn = Conversions.ToString(connResult);

                Cnn = UDataProvider.GetConnection(LoginConn);
                UDataProvider.OpenConnection(ref Cnn);

                #region 获取数据
                // A non-empty ErrDesc after the lookup stops the run before any write. The
                // lookup's message is replaced by a system-error prefix plus the VB Err
                // description, the transaction is voted to abort and null is returned.
                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    Cnn = null;
                    if (Operators.CompareString(strError, "", false) == 0)
                    {
                        ErrDesc = "系统错误：" + Information.Err().Description;
                    }
                    else
                    {
                        ErrDesc = Strings.Trim(strError);
                    }
                    SetAbort();
                    return null;
                }
                // 判断该账套是否开启了零售与会员卡之间的关系
                string strVipCardType;
                // The StoredCardAsVIPCard setting of the account named in the OrgID attribute
                // decides whether VIP cards are generated as well. Only a value of exactly 1 turns
                // this on, and a missing row counts as off. A non-numeric value makes ToInteger
                // throw and fails the whole call.
                dt = UDataProvider.GetTable(Cnn, "select fchrValue from Setting with(nolock) where fchrparamtercode='StoredCardAsVIPCard' and fchraccountid ='" + SqlText(Conversions.ToString(myDOMEl_Root.getAttribute("OrgID"))) + "' ");
                if (dt.Rows.Count > 0)
                {
                    if (Conversions.ToInteger(dt.Rows[0]["fchrValue"].ToString()) == 1)
                    {
                        strVipCardType = Conversions.ToString(1);
                    }
                    else
                    {
                        strVipCardType = Conversions.ToString(0);
                    }
                }
                else
                {
                    strVipCardType = Conversions.ToString(0);
                }

                // The root attributes are copied into InputMessage fields, which then feed the
                // procedure parameters in the same order.
                Msg.Record1 = Conversions.ToString(myDOMEl_Root.getAttribute("fchrItemID"));
                Msg.Record2 = Conversions.ToString(myDOMEl_Root.getAttribute("flotInitAmount"));


                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("OrgIDs"));

                Msg.Record3 = strIsNo;
                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("MinNum"));
                Msg.Record4 = strIsNo;
                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("MaxNum"));
                Msg.Record5 = strIsNo;
                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("FString"));
                Msg.Record6 = strIsNo;
                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("BString"));
                Msg.Record7 = strIsNo;
                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("OptionType"));
                Msg.Record8 = strIsNo;
                Msg.Record9 = "";
                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("OrgID"));
                Msg.Record10 = strIsNo;

                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("fdtmInvalidDate"));
                Msg.Record11 = strIsNo;
                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("fchrPassword"));
                Msg.Record12 = strIsNo;
				

                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("fchrOrgID"));
                Msg.Record13 = strIsNo;
                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("fchrStoreDefineID"));
                Msg.Record14 = strIsNo;
                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("fchrMemo"));
                Msg.Record15 = strIsNo;
                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("fintState"));
                Msg.Record16 = strIsNo;
                strIsNo = Conversions.ToString(myDOMEl_Root.getAttribute("flotDiscount"));
                // A blank flotDiscount is sent as 0, so the procedure always receives a number.
                if (Operators.CompareString(strIsNo, "", false) == 0)
                {
                    strIsNo = "0";
                }
                Msg.Record17 = strIsNo;
                string StoreIDs = Conversions.ToString(myDOMEl_Root.getAttribute("StoreIDs"));




                #endregion
                //数据处理
                #region 数据处理(专有数据处理)
                #region 存储过程
                strsql = "dbo.s_U8RM_StoredCardBatchGen";
                myParam = new SqlParameter[19];

                myParam[0] = new SqlParameter("@fchrItemID", Msg.Record1);
                myParam[1] = new SqlParameter("@flotInitAmount", Msg.Record2);
                myParam[2] = new SqlParameter("@OrgIDs", Msg.Record3);
                myParam[3] = new SqlParameter("@MinNum", Msg.Record4);
                myParam[4] = new SqlParameter("@MaxNum", Msg.Record5);
                myParam[5] = new SqlParameter("@FString", Msg.Record6);
                myParam[6] = new SqlParameter("@BString", Msg.Record7);
                myParam[7] = new SqlParameter("@OptionType", Msg.Record8);
                // NumOfHasExist and StrHasExistCardCode are InputOutput, and the procedure reports
                // through them the count and the list of requested codes that already existed. The
                // string parameter is seeded with 1000 spaces because its size is taken from that
                // initial value, which leaves room for up to 1000 returned characters.
                myParam[8] = new SqlParameter("@NumOfHasExist", (object)0);
                myParam[8].DbType = DbType.Int32;
                myParam[8].Direction = ParameterDirection.InputOutput;
                myParam[9] = new SqlParameter("@StrHasExistCardCode", new string(' ', 1000));
                myParam[9].DbType = DbType.String;
                myParam[9].Direction = ParameterDirection.InputOutput;
                myParam[10] = new SqlParameter("@CurOrgID", Msg.Record10);
                //将操作员传入
                myParam[11] = new SqlParameter("@Operator", strOperator);
                myParam[12] = new SqlParameter("@fdtmInvalidDate", Msg.Record11);
                // A non-empty invalid date is parsed only to validate it. Text that is not a date
                // throws and reaches the catch before any procedure has run.
                if (Operators.CompareString(Msg.Record11, "", false) != 0)
                {
                    dtmInvalidDate = Conversions.ToDate(Msg.Record11);
                }

                //机构，门店控制生成储值卡机构、门店
                myParam[13] = new SqlParameter("@fchrOrgID", Msg.Record13);
                myParam[14] = new SqlParameter("@fchrStoreDefineID", Msg.Record14);
                //备注,状态，会员价格处理
                myParam[15] = new SqlParameter("@fchrMemo", Msg.Record15);
                myParam[16] = new SqlParameter("@fintState", Msg.Record16);
                myParam[17] = new SqlParameter("@flotDiscount", Msg.Record17);
                myParam[18] = new SqlParameter("@storeids", StoreIDs);
                UDataProvider.ExecuteNonQuery(Cnn, strsql, myParam, CommandType.StoredProcedure);



                if (Conversions.ToDouble(strVipCardType) == 1)
                {
                    strsql = "dbo.dt_RM_VIPCardBatchGen";
                    myParam2 = new SqlParameter[14];
                    // VIP cards start today, formatted yyyy-MM-dd, and end on the stored-card
                    // invalid date. The org list is passed as a ready-made SQL list, so o1,o2
                    // becomes ('o1','o2').
                    myParam2[0] = new SqlParameter("@StartDate", DateTime.Now.ToString("yyyy-MM-dd").ToString());
                    myParam2[1] = new SqlParameter("@EndDate", Msg.Record11);
                    myParam2[2] = new SqlParameter("@ToOrgType", "1");
                    myParam2[3] = new SqlParameter("@OrgIDs", "('" + Msg.Record3.Replace(",", "','") + "')");
                    myParam2[4] = new SqlParameter("@fchrOrgID", Msg.Record13);
                    myParam2[5] = new SqlParameter("@fchrStoreDefineID", Msg.Record14);
                    myParam2[6] = new SqlParameter("@MinNum", Msg.Record4);
                    myParam2[7] = new SqlParameter("@MaxNum", Msg.Record5);
                    myParam2[8] = new SqlParameter("@FString", Msg.Record6);
                    myParam2[9] = new SqlParameter("@BString", Msg.Record7);
                    myParam2[10] = new SqlParameter("@UseVerify", "0");
                    myParam2[11] = new SqlParameter("@OptionType", "Add");
                    myParam2[12] = new SqlParameter("@NumOfHasExist", (object)0);
                    myParam2[12].DbType = DbType.Int32;
                    myParam2[12].Direction = ParameterDirection.InputOutput;
                    myParam2[13] = new SqlParameter("@StrHasExistCardCode", new string(' ', 1000));
                    myParam2[13].DbType = DbType.String;
                    myParam2[13].Direction = ParameterDirection.InputOutput;
                    UDataProvider.ExecuteNonQuery(Cnn, strsql, myParam2, CommandType.StoredProcedure);
                }

                md5 = new MD5CryptoServiceProvider();
                myCopy = new SqlBulkCopy(Cnn);
                // Selects the rows whose fchrCryString is still the literal '001'; they receive
                // real integrity values below. The empty fchrMainID column gives each row a slot
                // for the batch ID.
                strsql = "select '' as fchrMainID,fchrStoredCardID,fchrStoredCardCode,fchrAccountID,flotAmount,fchrCryString,fchrDESString,fchrPassword  from StoredCard with(nolock) where fchrCryString ='001'";
                dt = UDataProvider.GetTable(Cnn, strsql);
                strPassword = Conversions.ToString(myDOMEl_Root.getAttribute("fchrPassword"));
                // A given password is DES-encrypted once with desKey and written to every card of
                // the batch; an empty password stays empty.
                if (Operators.CompareString(strPassword, "", false) != 0)
                {
                    strPassword = Encrypt(strPassword, desKey);
                }
                // One GUID per call ties every row of this batch together in StoredCardBatchGen,
                // and the after-procedure receives it to find them.
                strMainID = System.Guid.NewGuid().ToString();

                if (dt.Rows.Count > 0)
                {
                    for (i = 0; i <= dt.Rows.Count - 1; i++)
                    {
                        Amount = Conversions.ToDouble(dt.Rows[i]["flotAmount"].ToString());
                        strMsg = Conversions.ToString(Amount);
                        strAccountID = dt.Rows[i]["fchrAccountID"].ToString();
                        // Builds the same digest message as SetCrystring. The account is braced
                        // first and upper-cased afterward, which gives the same text because
                        // braces have no case, so CheckAmount accepts these cards.
                        if (strAccountID.Length == 36)
                        {
                            strAccountID = "{" + strAccountID + "}";
                        }
                        strCryMsg = dt.Rows[i]["fchrStoredCardCode"].ToString().ToUpper() + strAccountID.ToUpper() + strMsg;
                        strCry = crystring(strCryMsg);

                        strDES = Encrypt(strMsg, desKey);
                        dt.Rows[i]["fchrCryString"] = strCry;
                        dt.Rows[i]["fchrDESString"] = strDES;
                        dt.Rows[i]["fchrPassword"] = strPassword;
                        dt.Rows[i]["fchrMainID"] = strMainID;
                    }
                    // The mappings match columns by name and send only these eight, so the column
                    // order of StoredCardBatchGen does not matter.
                    myCopy.DestinationTableName = "StoredCardBatchGen";
                    myCopy.ColumnMappings.Add("fchrMainID", "fchrMainID");
                    myCopy.ColumnMappings.Add("fchrStoredCardID", "fchrStoredCardID");
                    myCopy.ColumnMappings.Add("fchrStoredCardCode", "fchrStoredCardCode");
                    myCopy.ColumnMappings.Add("fchrAccountID", "fchrAccountID");
                    myCopy.ColumnMappings.Add("flotAmount", "flotAmount");
                    myCopy.ColumnMappings.Add("fchrCryString", "fchrCryString");
                    myCopy.ColumnMappings.Add("fchrDESString", "fchrDESString");
                    myCopy.ColumnMappings.Add("fchrPassword", "fchrPassword");
                    myCopy.WriteToServer(dt);

                    // Runs only when rows were found, after the bulk copy, so the procedure sees
                    // the whole batch under strMainID together with the VIP flag.
                    strsql = "dbo.dt_RM_StoredCardBatchGenAfter";
                    myParamAfter[0] = new SqlParameter("@fchrMainID", strMainID);
                    myParamAfter[1] = new SqlParameter("@StoredCardAsVIPCard", strVipCardType);
                    UDataProvider.ExecuteNonQuery(Cnn, strsql, myParamAfter, CommandType.StoredProcedure);
                }
                //判断储值卡是否与会员卡挂钩
                if (Conversions.ToDouble(strVipCardType) == 1)
                {
                    // The VIP counts are read only in this branch, because myParam2 holds the VIP
                    // procedure's parameters only when that procedure ran. Without VIP, the output
                    // looks like <Ret NumOfHasExist='2' CardCodesHasExist='...'/>.
                    OutXML = "<Ret NumOfHasExist='" + myParam[8].Value.ToString() + "' CardCodesHasExist='" + myParam[9].Value.ToString() + "'  NumOfHasExistVIP='" + myParam2[12].Value.ToString() + "' CardCodesHasExistVIP='" + myParam2[13].Value.ToString() + "' />";
                }
                else
                {
                    OutXML = "<Ret NumOfHasExist='" + myParam[8].Value.ToString() + "' CardCodesHasExist='" + myParam[9].Value.ToString() + "'/>";
                }
                ErrDesc = Strings.Trim(strError);
                myCopy.Close();
                UDataProvider.CloseConnection(ref Cnn);
                Cnn = null;
                SetComplete();
                #endregion
                #endregion

            }
            catch (Exception ex)
            {
                // Any failure, including a procedure error, invalid date or bulk copy error, lands
                // here. ErrDesc gets a system-error prefix plus the exception message taken
                // through the VB Err object, and the transaction is voted to abort.
                ProjectData.SetProjectError(ex);
                Cnn = null;
                if (Operators.CompareString(strError, "", false) == 0)
                {
                    ErrDesc = "系统错误：" + Information.Err().Description;
                }
                else
                {
                    ErrDesc = Strings.Trim(strError);
                }
                SetAbort();
                ProjectData.ClearProjectError();
            }
            return null;
        }

        /// <summary>
        /// DES-encrypts the default-encoding bytes of the text, using the ASCII bytes of sKey as
        /// both key and IV, and returns the ciphertext as upper-case hex with two characters per
        /// byte. With the provider's default CBC mode and PKCS7 padding, the output is a whole
        /// number of 8-byte blocks: the 3-character text 100 gives 8 bytes, that is 16 hex
        /// characters. A key that does not encode to exactly 8 bytes makes the Key assignment
        /// throw.
        /// </summary>
        protected string Encrypt(string pToEncrypt, string sKey)//加密函数
        {
            string Encrypt;
            DESCryptoServiceProvider des = new DESCryptoServiceProvider();
            byte[] inputByteArray = System.Text.Encoding.Default.GetBytes(pToEncrypt);
            des.Key = System.Text.Encoding.ASCII.GetBytes(sKey);
            des.IV = System.Text.Encoding.ASCII.GetBytes(sKey);
            System.IO.MemoryStream ms = new System.IO.MemoryStream();
            CryptoStream cs = new CryptoStream(ms, des.CreateEncryptor(), CryptoStreamMode.Write);
            cs.Write(inputByteArray, 0, inputByteArray.Length);
            cs.FlushFinalBlock();
            System.Text.StringBuilder ret = new System.Text.StringBuilder();
            byte b;
            foreach (byte b_loopVariable in ms.ToArray())
            {
                b = b_loopVariable;
                ret.AppendFormat("{0:X2}", b);
            }
            Encrypt = ret.ToString();
            return Encrypt;
        }

        /// <summary>
        /// Reverses Encrypt. It reads the hex text two characters at a time into bytes, decrypts
        /// with the same key-and-IV rule and decodes the result with the default encoding. The
        /// array length is round(len / 2 - 1) + 1, so 16 hex characters give 8 bytes. Characters
        /// that are not hex digits make Convert.ToInt32 throw.
        /// </summary>
        public static string Decrypt(string pToDecrypt, string sKey)//解密
        {
            string Decrypt;
            DESCryptoServiceProvider des = new DESCryptoServiceProvider();
            int i;
            byte[] inputByteArray = new byte[(int)System.Math.Round((pToDecrypt.Length / 2.0) - 1.0) + 1];


            for (i = 0; i <= (int)System.Math.Round((pToDecrypt.Length / 2.0) - 1.0); i++)
            {
                int num = Convert.ToInt32(pToDecrypt.Substring(i * 2, 2), 16);
                inputByteArray[i] = (byte)num;
            }
            des.Key = System.Text.Encoding.ASCII.GetBytes(sKey);
            des.IV = System.Text.Encoding.ASCII.GetBytes(sKey);
            System.IO.MemoryStream ms = new System.IO.MemoryStream();
            CryptoStream cs = new CryptoStream(ms, des.CreateDecryptor(), CryptoStreamMode.Write);
            cs.Write(inputByteArray, 0, inputByteArray.Length);
            cs.FlushFinalBlock();
            Decrypt = System.Text.Encoding.Default.GetString(ms.ToArray());
            return Decrypt;
        }
        /// <summary>
        /// No per-activation setup or cleanup is done; the only instance state, getms, is set up in
        /// the constructor.
        /// </summary>
        protected override void Activate()
        {
        }

        /// <summary>
        /// Returning false keeps COM+ from pooling instances of this component.
        /// </summary>
        protected override bool CanBePooled()
        {
            return false;
        }

        protected override void Deactivate()
        {
        }

        /// <summary>
        /// Casts the abort vote only when the current context has a transaction; with
        /// TransactionOption.Required on the class, that is the normal case.
        /// </summary>
        private void SetAbort()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetAbort();
            }
        }

        /// <summary>
        /// Counterpart of SetAbort, and the public methods end with one of the two. Both set the
        /// same context vote, so the last one called before the outer call returns decides between
        /// commit and rollback.
        /// </summary>
        private void SetComplete()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetComplete();
            }
        }

        #region Structure、Enum、交易类型常量定义
        /// <summary>
        /// Holds the BatchGenStoredCard root attributes by position: 1 fchrItemID, 2
        /// flotInitAmount, 3 OrgIDs, 4 MinNum, 5 MaxNum, 6 FString, 7 BString, 8 OptionType, 9
        /// always empty, 10 OrgID, 11 fdtmInvalidDate, 12 fchrPassword, 13 fchrOrgID, 14
        /// fchrStoreDefineID, 15 fchrMemo, 16 fintState, and 17 flotDiscount, where a blank becomes
        /// 0.
        /// </summary>
        private struct InputMessage
        {
            public string Record1;
            public string Record2;
            public string Record3;
            public string Record4;
            public string Record5;
            public string Record6;
            public string Record7;
            public string Record8;
            public string Record9;
            public string Record10;
            public string Record11;
            public string Record12;
            public string Record13;
            public string Record14;
            public string Record15;
            public string Record16;
            public string Record17;
        }
        #endregion

        /// <summary>
        /// Dispatch interface seen by COM clients. Its Guid equals InterfaceId, and the class uses
        /// ClassInterfaceType.None, so COM clients reach the class through these members. Each
        /// DispId must stay fixed for late-bound callers.
        /// </summary>
        [ComVisible(true), Guid("17783B22-28ED-432B-B257-4CB9AB6405CA")]
        public interface _ClsStoredCard
        {
            //储值卡
            [DispId(1)]
            object DeleteRechargePromotion(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);
            [DispId(2)]
            object RechargePloyAudit(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);
            [DispId(3)]
            object SaveRechargePromotion(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);
            [DispId(4)]
            object SaveSC_Exp(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [DispId(5)]
            object Save(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc);
            [DispId(6)]
            object Save_base(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc);

            [DispId(7)]
            object SetCardChange(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);
            [DispId(8)]
            object SetCardStopOrStart(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [DispId(9)]
            object CheckCardPW(string connstring, object strInxml, ref object ErrDesc);
            [DispId(10)]
            object SetCardPW(string connstring, object strInxml, ref object ErrDesc);
            [DispId(11)]
            object SetCardInfo(string connstring, object strInxml, ref object ErrDesc);
            [DispId(12)]
            object SetStoredCardPW(string UserInfo, object strInxml, ref object OutXML, ref object ErrDesc);
            [DispId(13)]
            object saleOperator(string connstring, object strInxml, ref object ErrDesc);
            [DispId(14)]
            object saleOperatorlog(string connstring, object strInxml, ref object ErrDesc);
            [DispId(15)]
            object setCardAmounts(string connstring, object strInxml, ref object ErrDesc);
            [DispId(16)]
            object setCardAmountslog(string connstring, object strInxml, ref object ErrDesc);
            [DispId(17)]
            object setCardReceipts(string connstring, object strInxml, ref object ErrDesc);


            [DispId(18)]
            object setCardAmountsForSave(string connstring, object strInxml, ref object ErrDesc);

            [DispId(19)]
            object setCardAmountsForSavelog(string connstring, object strInxml, ref object ErrDesc);

            [DispId(20)]
            object setCardAmount(string connstring, object strInxml, ref object ErrDesc);
            [DispId(21)]
            object setCardAmountlog(string connstring, object strInxml, ref object ErrDesc);

            /// <summary>
            /// setCardAmountNew and setCardAmountTaldaVelLog take an already opened SqlConnection,
            /// which setCardAmount and setCardAmountlog supply.
            /// </summary>
            [DispId(22)]
            object setCardAmountNew(SqlConnection cnn, object strInxml, ref object ErrDesc);
            [DispId(23)]
            object setCardAmountTaldaVelLog(SqlConnection cnn, object strInxml, ref object ErrDesc);
            [DispId(24)]
            object setSNStatus(string connstring, object strInxml, ref object strOutXml, ref object ErrDesc);
            [DispId(25)]
            object setSNBack(string connstring, object strInxml, ref object strOutXml, ref object ErrDesc);
            [DispId(26)]
            object setSNOffline(string connstring, object strInxml, ref object strOutXml, ref object ErrDesc);
            [DispId(27)]
            object SetAbortCardAmount(string connstring, object strInxml, ref object ErrDesc);
            [DispId(28)]
            object DeleteCard(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc);
            [DispId(29)]
            object setSCID(string connstring, object strInxml, ref object strOutXml, ref object ErrDesc);

            [DispId(30)]
            object BatchGenStoredCard(string UserInfo, object inXML, ref object OutXML, ref object ErrDesc);

            [DispId(31)]
            object SynchoU8VIPInfo(string UserInfo, object inXML, object inSchemaXML, ref object OutXML, ref object ErrDesc);
        }
    }
}
