/*
 * Looks up VIP member archives and point balances for a store, first in the local database and,
 * when the connection type is "2", through remote member and point interfaces called via
 * O2OU8Handler.GetResultFromBackByUE. GetVipArch and GetVipArchTaldaVel parse Filter/MyFilter XML,
 * check the store and member keys, run procGetVipArch, and return either the DataSet encoded by
 * NetworkUtility.EncodeDataSet or a WebSeriveResult/Error element holding the Base64 of a UTF-8
 * message. When a member is not found locally, getVipInfoFromTaldaVel fetches it remotely,
 * InsertIntoUEVipCustomer stores it, and the procedure is run again. getnewyilianpiont requests
 * only point changes newer than getPointNewTime, saves them through saveTaldaVelVipPoint type 2,
 * and reads fresh totals from s_U8RM_newVIPPoint. SQL text is built by concatenation with values
 * passed through EscapeSql, and lookup results are kept in the shared dsStoredCard field.
 */
using System;
using System.Text;

using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Xml;

using System.Configuration;
using Newtonsoft;
using System.Web;
using System.Web.SessionState;
using UFIDA.Retail.Utility;
using UFIDA.U8.RM.Lib.Business.U8RM_TaldaVel;

public partial class VIPPointHandler : WebServiceHandlerBase 
{
        /// <summary>
        /// Doubles each single quote so the value can sit between quotes in concatenated SQL text;
        /// for example a'b becomes a''b. A null value becomes an empty string instead of throwing.
        /// </summary>
        private static string EscapeSql(string value)
        {
            if (value == null)
            {
                return "";
            }
            return value.Replace("'", "''");
        }

        /// <summary>
        /// Reads one fchrInterFace value from TaldaVelInterFace for the given method name and
        /// returns an empty string when there is no table or row, so callers must treat "" as not
        /// configured.
        /// </summary>
        public static string getUEmethod(string methodkey) 
        {
            string meMethodName = "";
            string strSql = "";
            
             // top 1 has no ORDER BY, so if several rows share the method name, this query does
             // not fix which one is returned.
             strSql = "  SELECT top 1  fchrInterFace from [TaldaVelInterFace] with(nolock) where fchrMethodeName='" + EscapeSql(methodkey) + "'";

            System.Data.DataSet dsIdentityData = DatabaseUtility.ExecuteDataSet(strSql);
            if (dsIdentityData != null && dsIdentityData.Tables.Count > 0 && dsIdentityData.Tables[0].Rows.Count > 0)
            {
                meMethodName = dsIdentityData.Tables[0].Rows[0]["fchrInterFace"].ToString();
               
            }
            return meMethodName;
        }

        /// <summary>
        /// Returns fchrValue for a parameter code in the account that owns the given store, or ""
        /// when nothing matches; getnewyilianpiont compares the result with "1" to decide whether
        /// points are refreshed.
        /// </summary>
        public string getSettingValue(string storeid, string fchrparacode)
        {
            string fchrValue = "";
            string strSql = "";
            // Only an exactly empty store ID takes the else branch; a null ID goes through the
            // first query, where EscapeSql turns it into an empty string.
            if (storeid != "")
            {
                strSql = "select fchrValue from Setting with(nolock)  where fchrAccountID in (select fchrAccountID from StoreDefine with(nolock) where fchrStoreDefineID='" + EscapeSql(storeid) + "') and fchrParamterCode='" + EscapeSql(fchrparacode) + "'";
            }
            else
            {
                // This branch does not filter on fchrparacode, so it returns the first Setting
                // value of any account other than the one fixed ID, whatever parameter was asked
                // for.
                strSql = "select top 1 fchrValue from Setting with(nolock)  where fchrAccountID <>'90CBEB8A-020C-4399-A649-B698004F85DE'";
            }

            System.Data.DataSet dsIdentityData = DatabaseUtility.ExecuteDataSet(strSql);
          
            if (dsIdentityData != null && dsIdentityData.Tables.Count > 0 && dsIdentityData.Tables[0].Rows.Count > 0)
            {
                // Only the first row is read; if the account has several rows for the code, the
                // rest are ignored.
                fchrValue = dsIdentityData.Tables[0].Rows[0]["fchrValue"].ToString();
            }
            return fchrValue;
        }



        /// <summary>
        /// Returns the newest fdtmAddTime among the member's point records that carry a platform
        /// point ID, as text. It falls back to the fixed earliest timestamp, so an incremental
        /// query starts from the beginning when no such record exists.
        /// </summary>
        public string getPointNewTime(string fchrVIPConsumerID)
        {
            string pointNewTime = "";
            string strSql = "";

            // Style 121 formats as yyyy-mm-dd hh:mi:ss.mmm, and varchar(19) cuts off the
            // milliseconds, so the value is accurate to the second. Because this format sorts in
            // time order, MAX over the strings gives the newest time.
            strSql = "select  max(convert(varchar(19),fdtmAddTime ,121)) as fdtmDate from VIPPointRecord with(nolock) where fintU8VIPPointID is not null and fchrVIPConsumerID='"+ EscapeSql(fchrVIPConsumerID) + "'";

            System.Data.DataSet dsIdentityData = DatabaseUtility.ExecuteDataSet(strSql);
            if (dsIdentityData != null && dsIdentityData.Tables.Count > 0 && dsIdentityData.Tables[0].Rows.Count > 0)
            {
                // MAX over no matching rows still returns one row holding NULL, so this DBNull
                // check, not the row count, is what detects a member without platform records.
                if (dsIdentityData.Tables[0].Rows[0]["fdtmDate"] == System.DBNull.Value)
                {
                    pointNewTime = "1900-01-01 00:00:00";
                    
                }
                else
                {
                    pointNewTime = dsIdentityData.Tables[0].Rows[0]["fdtmDate"].ToString();
                }
             }
            else 
            {
                pointNewTime = "1900-01-01 00:00:00";
            }
            return pointNewTime;
        }
       
        /// <summary>
        /// This is the main member lookup. UEConnectType "2" turns on the remote balance refresh
        /// and the remote fallback; any other value uses only procGetVipArch. queryDecryptXml must
        /// be well-formed, because LoadXml runs outside the try block and its exceptions reach the
        /// caller.
        /// </summary>
        private string GetVipArch(string UEConnectType,string queryDecryptXml)
        {
            string[] strStoreIDs;
            string[] strVipCodes;
            string[] strDecryptValues;
            string[] strCsmIDs;
            string[] strwechatmemberids;
            string[] strphones;
            string[] straccountids;
            string[] strufliters;
            string[] strqueryrecordcounts;
            
            string strResult = "";
            XmlDocument qXmlDoc = new XmlDocument();
            qXmlDoc.LoadXml(queryDecryptXml);
            // The arrays are sized to the number of Filter elements and filled per element, but
            // only index 0 is used below. With zero Filter elements, the first access to index 0
            // throws inside the try and comes back as an error result.
            XmlNodeList qIDNodes = qXmlDoc.GetElementsByTagName("Filter");
            int iNodeLength = qIDNodes.Count;
            strStoreIDs = new string[iNodeLength];
            strVipCodes = new string[iNodeLength];
            strDecryptValues = new string[iNodeLength];
            strCsmIDs = new string[iNodeLength];
            strwechatmemberids = new string[iNodeLength];
            strphones = new string[iNodeLength];
            straccountids = new string[iNodeLength];

            strufliters = new string[iNodeLength];
             strqueryrecordcounts = new string[iNodeLength];
            int i = 0;
            string strMessage = "";
            foreach (XmlNode xnIDNode in qIDNodes)
            {
                // fchrStoreDefineID takes priority; the StoreID field is read only when
                // fchrStoreDefineID is absent.
                XmlNode xn = xnIDNode.SelectSingleNode("MyFilter[@Field='fchrStoreDefineID']");
                if (xn != null)
                {
                    // A matched MyFilter must carry a Value attribute, or the .Value access
                    // throws.
                    strStoreIDs[i] = xn.Attributes["Value"].Value;
                }
                else
                {
                    xn = xnIDNode.SelectSingleNode("MyFilter[@Field='StoreID']");
                    if (xn != null)
                        strStoreIDs[i] = xn.Attributes["Value"].Value;
                }
                xn = xnIDNode.SelectSingleNode("MyFilter[@Field='VipCode']");
                if (xn != null)
                    strVipCodes[i] = xn.Attributes["Value"].Value;
                xn = xnIDNode.SelectSingleNode("MyFilter[@Field='DecryptValue']");
                if (xn != null)
                    strDecryptValues[i] = xn.Attributes["Value"].Value;
                xn = xnIDNode.SelectSingleNode("MyFilter[@Field='wechatmemberid']");
                if (xn != null)
                    strwechatmemberids[i] = xn.Attributes["Value"].Value;
                xn = xnIDNode.SelectSingleNode("MyFilter[@Field='Cmobilephone']");
                if (xn != null)
                    strphones[i] = xn.Attributes["Value"].Value;


                xn = xnIDNode.SelectSingleNode("MyFilter[@Field='AccountID']");
                if (xn != null)
                    straccountids[i] = xn.Attributes["Value"].Value;

                // Unlike the other keys, CsmID, fbitUEFliter and fintquery get defaults ("", "0",
                // "0") when missing, so those procedure parameters are never left null.
                xn = xnIDNode.SelectSingleNode("MyFilter[@Field='CsmID']");
                if (xn != null)
                    strCsmIDs[i] = xn.Attributes["Value"].Value;
                else
                    strCsmIDs[i] = "";

                xn = xnIDNode.SelectSingleNode("MyFilter[@Field='fbitUEFliter']");
                if (xn != null)
                    strufliters[i] = xn.Attributes["Value"].Value;
                else
                    strufliters[i] = "0";


                xn = xnIDNode.SelectSingleNode("MyFilter[@Field='fintquery']");
                if (xn != null)
                    strqueryrecordcounts[i] = xn.Attributes["Value"].Value;
                else
                    strqueryrecordcounts[i] = "0";

                i++;
                   
            }
            try
            {
                // The store ID is required. The message is looked up by resource key for
                // languageType, and the hard-coded text is used only when that lookup returns
                // empty.
                if (string.IsNullOrEmpty(strStoreIDs[0]))
                {
                    strMessage = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_INPUTSTORTIDNULL");
                    if (string.IsNullOrEmpty(strMessage))
                    {
                        strMessage = "传入的参数错误：门店ID[StoreID]为空！";
                    }

                    // Error results wrap the Base64 of the UTF-8 message bytes in
                    // WebSeriveResult/Error, which keeps non-ASCII text and XML special characters
                    // out of the markup.
                    return "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";

                }

              

                // At least one member key must be present: VipCode, DecryptValue, CsmID,
                // Cmobilephone or wechatmemberid.
                if (string.IsNullOrEmpty(strVipCodes[0]) && string.IsNullOrEmpty(strDecryptValues[0]) && string.IsNullOrEmpty(strCsmIDs[0]) && string.IsNullOrEmpty(strphones[0]) && string.IsNullOrEmpty(strwechatmemberids[0]))
                {
                    strMessage = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_INPUTVIPCUSTINFO");
                    if (string.IsNullOrEmpty(strMessage))
                    {
                        strMessage = "请输入会员卡号[VipCode]或会员信息（客户名称、电话号码、手机号码、证件号码）！";
                    }
                    return "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";

                }

                // Every parameter value comes from the first Filter element only.
                SqlParameter[] parameters = new SqlParameter[]{
                            new SqlParameter("@StoreID",System.Data.SqlDbType.VarChar),
                            new SqlParameter("@VipCode",System.Data.SqlDbType.NVarChar),
                            new SqlParameter("@DecryptValue",System.Data.SqlDbType.NVarChar),
                            new SqlParameter("@CsmID",System.Data.SqlDbType.VarChar),
							  new SqlParameter("@wechatmemberid",System.Data.SqlDbType.VarChar),
                            new SqlParameter("@fbitUEFliter",System.Data.SqlDbType.VarChar),
                            new SqlParameter("@fintquery",System.Data.SqlDbType.VarChar)

                            };


                parameters[0].Value = strStoreIDs[0];
                parameters[1].Value = strVipCodes[0];
                parameters[2].Value = strDecryptValues[0];
                parameters[3].Value = strCsmIDs[0];
                // A missing wechatmemberid, or the literal text "null" in any letter case, is sent
                // as an empty string.
                if (strwechatmemberids[0] == null || strwechatmemberids[0].ToLower() =="null")
                    strwechatmemberids[0] = "";
                parameters[4].Value = strwechatmemberids[0];
                parameters[5].Value = strufliters[0];
                parameters[6].Value = strqueryrecordcounts[0];
                // The result is stored in the dsStoredCard field, and the encoded DataSet returned
                // to the caller is that field's content after any balance overlay.
                dsStoredCard = DatabaseUtility.RunProcRDset("procGetVipArch", parameters);

                if (dsStoredCard != null && dsStoredCard.Tables[0].Rows.Count > 0)
                {
                    // With connection type "2" and a non-zero fintWechatID on the first row,
                    // balances are refreshed from the remote point log before encoding. A DBNull
                    // ID counts as "0" and skips the refresh.
                    if (UEConnectType == "2")
                    {
                        string fintWechatID = "0";
                        if (dsStoredCard.Tables[0].Rows[0]["fintWechatID"] != System.DBNull.Value)
                        {
                            fintWechatID = dsStoredCard.Tables[0].Rows[0]["fintWechatID"].ToString();
                        }
                        if (fintWechatID != "0")
                        {

                         
                            // If getnewyilianpiont returns null, the row keeps the figures from
                            // procGetVipArch. It does this when the store's IsAutoGetNewVipPoint
                            // setting is not "1" or the remote call yields nothing.
                            System.Data.DataSet dsOldIdentityData = getnewyilianpiont(strStoreIDs[0], dsStoredCard.Tables[0].Rows[0]["fchrvipconsumerid"].ToString(), fintWechatID);


                            if (dsOldIdentityData != null && dsStoredCard.Tables[0].Rows.Count > 0)
                            {
                                // Six total and balance columns of the first row are overwritten
                                // from s_U8RM_newVIPPoint, so the encoded result shows totals that
                                // include the points just saved.
                                dsStoredCard.Tables[0].Rows[0]["flotPointBalance"] = dsOldIdentityData.Tables[0].Rows[0]["flotPointBalance"];
                                dsStoredCard.Tables[0].Rows[0]["fintReturnTotal"] = dsOldIdentityData.Tables[0].Rows[0]["fintReturnTotal"];
                                dsStoredCard.Tables[0].Rows[0]["flotInitialTotal"] = dsOldIdentityData.Tables[0].Rows[0]["flotInitialTotal"];
                                dsStoredCard.Tables[0].Rows[0]["fintTotal"] = dsOldIdentityData.Tables[0].Rows[0]["fintTotal"];
                               
                                dsStoredCard.Tables[0].Rows[0]["fintInitTotal"] = dsOldIdentityData.Tables[0].Rows[0]["fintInitTotal"];
                                dsStoredCard.Tables[0].Rows[0]["fintPointPayTotal"] = dsOldIdentityData.Tables[0].Rows[0]["fintPointPayTotal"];
                                
                            }
                        }




                    }
                    strResult = NetworkUtility.EncodeDataSet(dsStoredCard);
                    return strResult;

                }
                else
                {
                    // When nothing is found locally, only connection type "2" with a DecryptValue
                    // tries the remote lookup. That lookup imports the member into local tables,
                    // and then the same procedure runs again with the same parameters.
                    if (UEConnectType == "2" && !string.IsNullOrEmpty(strDecryptValues[0]))
                    {
                        if (strStoreIDs.Length > 0)
                        {
                            
                            string strErrorMessagegetauth = "";
                            // An authorisation error stops the lookup and is returned as an error
                            // result instead of the not-found message.
                            TaldaVelTokInfo tokinfo = StoredCardHandlerUE.GetUEAuth("", "", strStoreIDs[0], ref strErrorMessagegetauth);
                            if (!string.IsNullOrEmpty(strErrorMessagegetauth))
                            {
                                return "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strErrorMessagegetauth)) + "</Error></WebSeriveResult>";
                            }

                            // operatorType 1 makes saveTaldaVelVipPoint resolve each point row's
                            // member through the map built during the import and guard the whole
                            // batch by member.
                            strResult = getVipInfoFromTaldaVel(tokinfo, strDecryptValues[0], strwechatmemberids[0],1);
                            if (strResult != "")
                            {
                                return strResult;
                            }
                        }


                        dsStoredCard = DatabaseUtility.RunProcRDset("procGetVipArch", parameters);
                        if (dsStoredCard != null && dsStoredCard.Tables[0].Rows.Count > 0)
                        {
                            strResult = NetworkUtility.EncodeDataSet(dsStoredCard);
                            return strResult;

                        }

                    }
                    // This is reached when nothing is found locally and either the remote path is
                    // not taken or the retry still finds no row.
                    strMessage = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDVIPCUSTNO");
                    if (string.IsNullOrEmpty(strMessage))
                    {
                        strMessage = "服务器上没有找到符合适用机构、品牌、有效期和已启用的会员！";
                    }
                    return "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";
                }
            }
            catch (Exception ex)
            {
                // Any exception, including a column missing from the procedure's result, is logged
                // and its message returned in the same Base64 error format.
                UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
                return "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            }
        }

        //获取最新的易联积分信息
        private System.Data.DataSet getnewyilianpiont(string storeid,string vipid, string strfintWechatID)
        {

            // Stays null, telling the caller to keep its own figures, when the setting is off, the
            // query XML is empty, authorisation fails, the remote call returns nothing or the
            // response has no data nodes.
            System.Data.DataSet dsnewpoint = null;   
            string strError = "";
          
                // The setting is read from the database on every call, for this store's account.
                if(getSettingValue(storeid, "IsAutoGetNewVipPoint") =="1")
                { 
                   // The point query is incremental. Only changes after the newest locally stored
                   // platform record are requested, and saveTaldaVelVipPoint type 2 deduplicates any
                   // overlap.
                   string strTime = getPointNewTime(vipid);

                   // YiLiannewQueryDetailXml builds the request from the member's platform ID and
                   // the start time; an empty result skips the remote call.
                   string strDetailQueryXml = YiLiannewQueryDetailXml(strfintWechatID, strTime);

                  if (strDetailQueryXml != "")
                    {
                            // A new handler and a fresh authorisation are obtained for each
                            // refresh; nothing is cached between calls here.
                            O2OU8Handler handle = new O2OU8Handler();
                            string strErrorMessagegetauth = "";
                            TaldaVelTokInfo tokinfo = StoredCardHandlerUE.GetUEAuth("", "", storeid, ref strErrorMessagegetauth);
                            if (!string.IsNullOrEmpty(strErrorMessagegetauth))
                            {
                                UFIDA.Retail.Utility.Logger.WriteLine("直连易联会员实时积分查询字符串报错：" + strErrorMessagegetauth);
                                return null;
                            }

                     UFIDA.Retail.Utility.Tracer.WriteLine("直连易联会员实时积分查询字符串：" + strDetailQueryXml);

                     // A transport error is only logged. Processing continues with whatever string
                     // came back, and an empty string ends the refresh.
                     string strResultignore = handle.GetResultFromBackByUE("2", TaldaVelInterFaceName.ylpointquery, strDetailQueryXml, tokinfo.Fchraccesstoken, tokinfo.FchrSecret, ref strError);
                         if (strError != "")
                        {
                            UFIDA.Retail.Utility.Logger.WriteLine("直连易联会员实时积分查询错误：" + strError);
                        }

                        UFIDA.Retail.Utility.Tracer.WriteLine("直连易联会员实时积分查询返回字符串：" + strResultignore);

                        if (strResultignore == "")
                        {
                            return null;
                        }
                        string strVipID = "";
                        // Newtonsoft converts the JSON response into an XmlDocument, and each data
                        // child of its root element becomes one point change row.
                        XmlDocument docudata = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(strResultignore);
                        XmlNodeList dataNodes = docudata.DocumentElement.SelectNodes("data");
                        if (dataNodes != null && dataNodes.Count > 0)
                        {
                            // The batch key joins year, month, day, minute, second and millisecond
                            // with no padding and no hour. For month 3, day 5, minute 7, second 9
                            // and millisecond 42, the digits 357942 follow the year.
                            strVipID = System.DateTime.Now.Year.ToString() + System.DateTime.Now.Month.ToString() + System.DateTime.Now.Day.ToString() + System.DateTime.Now.Minute.ToString() + System.DateTime.Now.Second.ToString() + System.DateTime.Now.Millisecond.ToString();
                            // Type 2 with a null map stores every row under vipid.
                            saveTaldaVelVipPoint(dataNodes, null, vipid, strVipID,2);




                            SqlParameter[] param2 = new SqlParameter[]{
                             
                             new SqlParameter("@fchrvipID",System.Data.SqlDbType.VarChar)
                                };

                            param2[0].Value = vipid;

                            // s_U8RM_newVIPPoint is read after the insert so its totals include
                            // the rows just saved; the caller reads the first row of its first
                            // table.
                            dsnewpoint = DatabaseUtility.RunProcRDset("s_U8RM_newVIPPoint", param2);


                        }
                    }

                }

            return dsnewpoint;
        
        }


        /// <summary>
        /// This lookup is keyed only by the platform member ID. Filter values overwrite each other,
        /// so the last Filter element holding each field wins, and the StoreID fallback used by
        /// GetVipArch is not read here.
        /// </summary>
        private string GetVipArchTaldaVel(string UEConnectType, string queryDecryptXml)
        {
            string strStoreID ="";
            string wechatmemberid = "";
            
                      
            string strResult = "";
            string strMessage = "";
            XmlDocument qXmlDoc = new XmlDocument();
            qXmlDoc.LoadXml(queryDecryptXml);
            XmlNodeList qIDNodes = qXmlDoc.GetElementsByTagName("Filter");
            foreach (XmlNode xnIDNode in qIDNodes)
            {
                XmlNode xn = xnIDNode.SelectSingleNode("MyFilter[@Field='fchrStoreDefineID']");
                if (xn != null)
                {
                    strStoreID = xn.Attributes["Value"].Value;
                }
                 
                xn = xnIDNode.SelectSingleNode("MyFilter[@Field='wechatmemberid']");
                if (xn != null)
                    wechatmemberid = xn.Attributes["Value"].Value; 
            }
            try
            {
                

                if (string.IsNullOrEmpty(strStoreID))
                {
                    strMessage = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_INPUTSTORTIDNULL");
                    if (string.IsNullOrEmpty(strMessage))
                    {
                        strMessage = "传入的参数错误：门店ID[StoreID]为空！";
                    }

                    return "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";

                }



                if (string.IsNullOrEmpty(wechatmemberid) )
                {
                    strMessage = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_INPUTVIPCUSTINFO");
                    if (string.IsNullOrEmpty(strMessage))
                    {
                        strMessage = "会员易联ID不能为空！";
                    }
                    return "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";

                }
                // For any type other than "2", all lookups are skipped and the not-found message
                // is returned.
                if (UEConnectType == "2")
                {
                   

                    {

                        string strErrorMessagegetauth = "";
                        TaldaVelTokInfo tokinfo = StoredCardHandlerUE.GetUEAuth("", "", strStoreID, ref strErrorMessagegetauth);
                        if (!string.IsNullOrEmpty(strErrorMessagegetauth))
                        {
                            return "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strErrorMessagegetauth)) + "</Error></WebSeriveResult>";
                        }

                        // Unlike GetVipArch, the remote import runs before any local lookup, and
                        // it uses operatorType 2. Each point row is therefore guarded by its own
                        // point ID rather than the whole batch being guarded by member.
                        strResult = getVipInfoFromTaldaVel(tokinfo, "", wechatmemberid, 2);
                        if (strResult != "")
                        {
                            return strResult;
                        }


                        // Only three parameters are sent by name here; the others that GetVipArch
                        // sends are not given.
                        SqlParameter[] parameters = new SqlParameter[]{
                            new SqlParameter("@StoreID",System.Data.SqlDbType.VarChar) ,
                             
                            new SqlParameter("@CsmID",System.Data.SqlDbType.VarChar),
                            new SqlParameter("@wechatmemberid",System.Data.SqlDbType.VarChar)
                            };

                       
                        parameters[0].Value = strStoreID;
                        
                        parameters[1].Value = "";
                        parameters[2].Value = wechatmemberid;
                        dsStoredCard = DatabaseUtility.RunProcRDset("procGetVipArch", parameters);
                        if (dsStoredCard != null && dsStoredCard.Tables[0].Rows.Count > 0)
                        {
                            strResult = NetworkUtility.EncodeDataSet(dsStoredCard);
                            return strResult;

                        }
                    }

                }
                // The resource key is the same as GetVipArch's not-found message, but the fallback
                // text differs.
                strMessage = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_VIPOPERT_FINDVIPCUSTNO");
                if (string.IsNullOrEmpty(strMessage))
                {
                    strMessage = "请配置易联授权！";
                }
                return "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strMessage)) + "</Error></WebSeriveResult>";

            }
            catch (Exception ex)
            {
                UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
                return "<WebSeriveResult><Error>" + System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            }
        }

        /// <summary>
        /// Queries through getVipCustomerByU8 with XML from CreateBackQueryXml and passes an error
        /// result back unchanged. Otherwise it fetches details for the returned oid nodes and hands
        /// both responses to InsertIntoVipCustomer; "" signals that the import ran.
        /// </summary>
        private string getVipInfoFromU8(string sender, string strDecryptValue, string strwechatmemberid)
        {
            string xmlStr = CreateBackQueryXml(sender, strDecryptValue, strwechatmemberid);
            string vipinfoResult = getVipCustomerByU8(xmlStr);



            string strResultDetail = "";

            XmlDocument doc = new XmlDocument();
            // The response must be well-formed XML; an error result is recognised by a
            // WebSeriveResult/Error element.
            doc.LoadXml(vipinfoResult);

            XmlNodeList errNodes = doc.SelectNodes("WebSeriveResult/Error");
            if (errNodes != null && errNodes.Count > 0)
            {

                return vipinfoResult;

            }

            // The detail query runs only when the member response contains
            // ufinterface/vm_memberh1b1/oid nodes; otherwise an empty detail string is passed on.
            XmlNodeList oidnodes = doc.SelectNodes("ufinterface/vm_memberh1b1/oid");
            if (oidnodes != null && oidnodes.Count > 0)
            {
                xmlStr = CreateBackQueryDetailXml(sender, oidnodes);
                strResultDetail = getVipCustomerByU8(xmlStr);

            }
            InsertIntoVipCustomer(vipinfoResult, strResultDetail);
            return "";
        }

        /// <summary>
        /// Imports a member from the remote interfaces in three steps: a member query, a point
        /// query built from the returned members, then InsertIntoUEVipCustomer. The return value is
        /// always "", so callers learn the result only by querying local tables afterwards.
        /// </summary>
        private string getVipInfoFromTaldaVel(TaldaVelTokInfo tokinfo, string strDecryptValue, string strwechatmemberid,int operatorType)
        {
            string xmlStr = CreateTaldaVelQueryXml(strDecryptValue, strwechatmemberid);
            UFIDA.Retail.Utility.Tracer.WriteLine("直连易联会员查询字符串：" + xmlStr);
            O2OU8Handler handle = new O2OU8Handler();
            string strError = "";
            string strInsertXMLDetail = "";



            // Interface names come from TaldaVelInterFaceName and "2" is passed as the connection
            // type. Errors are logged but do not stop the method.
            string strResult = handle.GetResultFromBackByUE("2", TaldaVelInterFaceName.ylmemberquery, xmlStr, tokinfo.Fchraccesstoken, tokinfo.FchrSecret, ref strError);
            if (strError != "")
            {
                UFIDA.Retail.Utility.Logger.WriteLine("直连易联会员查询字符串：" + strError);
            }
             
            UFIDA.Retail.Utility.Tracer.WriteLine("直连易联会员查询返回字符串：" + strResult);

            // An empty response skips the import entirely. A non-empty response is imported even
            // when it has no data nodes, in which case no point query is made.
            if (strResult != "")
            {
                XmlDocument docudata = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(strResult);
                XmlNodeList dataNodes = docudata.DocumentElement.SelectNodes("data");
                if (dataNodes != null && dataNodes.Count > 0)
                {

                    // If TaldaVelQueryDetailXml returns "", the point detail stays empty and no
                    // points are saved.
                    xmlStr = TaldaVelQueryDetailXml(dataNodes);

                    if (xmlStr != "")
                    {

                        UFIDA.Retail.Utility.Tracer.WriteLine("直连易联会员积分查询字符串：" + xmlStr);

                        strInsertXMLDetail = handle.GetResultFromBackByUE("2", TaldaVelInterFaceName.ylpointquery, xmlStr, tokinfo.Fchraccesstoken, tokinfo.FchrSecret, ref strError);
                         if (strError != "")
                        {
                            UFIDA.Retail.Utility.Logger.WriteLine("直连易联会员积分查询错误：" + strError);
                        }

                        UFIDA.Retail.Utility.Tracer.WriteLine("直连易联会员积分查询返回字符串：" + strInsertXMLDetail);
                        
                    }
                    
                }
                // dataNodes here are the member rows, not the points; the points are passed as the
                // raw JSON string.
                InsertIntoUEVipCustomer(tokinfo, dataNodes, strInsertXMLDetail, operatorType);
               


            }
            return "";
        }

        /// <summary>
        /// Order matters. InsertVipInfo must run first to fill oidsHash, which maps platform member
        /// id to local consumer id. Without that map, saveTaldaVelVipPoint type 1 writes no rows. The
        /// consumer sync then runs, and the valid-date procedure runs only when points were saved.
        /// </summary>
        private bool InsertIntoUEVipCustomer(TaldaVelTokInfo tokinfo, XmlNodeList oidnodes, string insertXMLDetail, int operatorType)
        {
            // Filled by InsertVipInfo; saveTaldaVelVipPoint looks up each point row's mid in it.
            Hashtable oidsHash = new Hashtable();
            string strVipID = "";
            string vipRandno = "";
            string brandId = tokinfo.FchrBrandID;
            string fchrUserGrade = "";
            // PointNo is a new GUID per call. It is given to InsertVipInfo, and the same value is
            // later sent as @fchrMainID to s_U8RM_SynchoU8VIPConsumer, linking the two steps.
            string PointNo = Guid.NewGuid().ToString();
            string cdefines = "";
            InsertVipInfo(oidnodes, oidsHash, ref strVipID, brandId, ref fchrUserGrade, PointNo,ref cdefines);
            if (insertXMLDetail != "")
            {

                // The point response is JSON and is converted to XML the same way as the member
                // response.
                XmlDocument docudata = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(insertXMLDetail);
                oidnodes = docudata.DocumentElement.SelectNodes("data");
                if (oidnodes != null && oidnodes.Count > 0)
                {
                    // This uses the same unpadded timestamp key as getnewyilianpiont. It marks
                    // this batch of point rows in fchrRandNo and is later passed to
                    // s_U8RM_VIPValidDate.
                    vipRandno = System.DateTime.Now.Year.ToString() + System.DateTime.Now.Month.ToString() + System.DateTime.Now.Day.ToString() + System.DateTime.Now.Minute.ToString() + System.DateTime.Now.Second.ToString() + System.DateTime.Now.Millisecond.ToString();

                    saveTaldaVelVipPoint(oidnodes, oidsHash, strVipID, vipRandno, operatorType);
                }

            }

                         
 

             SqlParameter[] param = new SqlParameter[]{
                             new SqlParameter("@inputcdefines",System.Data.SqlDbType.VarChar),
                             new SqlParameter("@fchrMainID",System.Data.SqlDbType.VarChar),
                             new SqlParameter("@fchrBrandID",System.Data.SqlDbType.VarChar)
                             };


                param[0].Value = cdefines;
                param[1].Value = PointNo;
                param[2].Value = tokinfo.FchrBrandID;



                // Runs after the points are saved, using the cdefines text that InsertVipInfo
                // returned by reference.
                DatabaseUtility.RunProc("s_U8RM_SynchoU8VIPConsumer", param);

                if (vipRandno != "")
                {

                    SqlParameter[] param4 = new SqlParameter[]{
                             new SqlParameter("@fchrRandNo",System.Data.SqlDbType.VarChar)
                                };

                    param4[0].Value = vipRandno;
                    DatabaseUtility.RunProc("s_U8RM_VIPValidDate", param4);
                }
          
            // Every path that reaches here returns true.
            return true;
        }

        /// <summary>
        /// Maps a sex code to a display label. "1" and "2" give the two fixed labels; any other
        /// value, including null, gives the unknown label.
        /// </summary>
        public string chageSex(string inttype)
        {
            if (inttype == "1")
            {
                return "男";
            }
            else if (inttype == "2")
            {
                return "女";
            }
            else
            {
                return "未知";

            }
        }

        /// <summary>
        /// Maps identity document codes "1" to "4" to fixed labels; any other value, including null
        /// or empty, returns the catch-all label.
        /// </summary>
        public string chageIdentityType(string inttype)
        {
            if (inttype == "1")
            {
                return "身份证";
            }
            else if (inttype == "2")
            {
                return "护照";
            }
            else if (inttype == "3")
            {
                return "教师证";
            }

            else if (inttype == "4")
            {
                return "警官证";
            }
            else
            {
                return "其它";

            }
        }

        /// <summary>
        /// Builds one SQL batch that inserts a VIPPointRecord row per point node and runs it with a
        /// single ExecuteScalar. Type 1 resolves each node's consumer from oidsHash and guards the
        /// whole batch; type 2 starts from the passed consumer ID and guards each row by its point
        /// ID.
        /// </summary>
        private void saveTaldaVelVipPoint(XmlNodeList oidnodes,Hashtable oidsHash,string fchrVIPConsumerID, string fchrRandNo,int type)
        {
            string strSql = "";
            string strVipID = "";
            string redcardtype = "";
            string strpoint = "";
            string changevalue = "";
            string update_type = "";
            string memo = "";
            
            string u8isnegative = "0";
            string backjson = "";
            string memojson = "";
            string out_sys_key = "";
            string pointSource = "";
            strSql = "";
            foreach (XmlNode xnIDNode in oidnodes)
            {

                pointSource = "";
                // For type 1 the consumer ID is cleared for each node, so a node whose mid has no
                // entry in oidsHash adds no insert.
                if (type == 1) //1更新执行U档案脚本
                {
                    fchrVIPConsumerID = "";
                }
                 
                // mid is the platform member ID; it is the key into oidsHash and is stored in
                // fintU8VIPConsumerID.
                XmlNode xn = xnIDNode.SelectSingleNode("mid");
                if (xn != null)
                    update_type = xn.InnerText;

                xn = xnIDNode.SelectSingleNode("source_code");
                if (xn != null)
                    redcardtype = xn.InnerText;

                // point_change_time is stored in fdtmDate and effective_period in fdtmValidDate.
                xn = xnIDNode.SelectSingleNode("point_change_time");
                if (xn != null)
                    memo = xn.InnerText;

                xn = xnIDNode.SelectSingleNode("effective_period");
                if (xn != null)
                    backjson = xn.InnerText;

                // When present, the memo is wrapped in the fixed prefix and stored as fchrDesc.
                xn = xnIDNode.SelectSingleNode("memo");
                if (xn != null)
                    memojson = "U会员在线获取(" + xn.InnerText + ")";
                else
                    memojson = "U会员在线获取";

                // chang_points goes to fintPoint and points_money to flotMoney; empty text in
                // either is stored as 0.
                xn = xnIDNode.SelectSingleNode("chang_points");
                if (xn != null)
                {
                    strpoint = xn.InnerText;
                    if (string.IsNullOrEmpty(strpoint))
                    {
                        strpoint = "0";
                    }
                }
                xn = xnIDNode.SelectSingleNode("points_money");
                if (xn != null)
                {
                    changevalue = xn.InnerText;
                    if (string.IsNullOrEmpty(changevalue))
                    {
                        changevalue = "0";
                    }
                }

                // action_type decides the fchrSource text, the value adjustment in
                // changUEPointValue and the negative flag.
                xn = xnIDNode.SelectSingleNode("action_type");
                if (xn != null)
                {
                    out_sys_key = xn.InnerText;
                   
                }
																										

                xn = xnIDNode.SelectSingleNode("id");
                if (xn != null)
                {
                    strVipID = xn.InnerText;
                    // action_type "3" sets the negative flag and "108" skips the node with no
                    // insert; both checks run only when the node has an id element.
                    if (out_sys_key == "3") //作废的记录，属性置为负数
                    {
                        u8isnegative = "1";
                    }

                    if (out_sys_key == "108") // 专属积分过期
                    {
                        continue;
                    }
                }
               

                // A map entry for the node's mid overrides the consumer ID, whichever type is
                // used.
                if(oidsHash!=null && oidsHash[update_type]!=null)
                { 
                    fchrVIPConsumerID = oidsHash[update_type].ToString();
                }


                xn = xnIDNode.SelectSingleNode("out_sys_key");
                if (xn != null)
                {
                    string out_sys_keystr = xn.InnerText;
                }
                   

                    // changUEtext turns the action type into the fchrSource text, and
                    // changUEPointValue may change the point value before it is inserted, based on
                    // the same action type.
                    pointSource = changUEtext(out_sys_key);
                    strpoint = changUEPointValue(out_sys_key, strpoint);


                // action_type "17" also sets the negative flag; the flag is written to both
                // fbitNegative and fintCalc1.
                if(out_sys_key == "17")   // V支付锁定
                    u8isnegative = "1";

               

                // A node without a consumer ID adds nothing to the batch.
                if (fchrVIPConsumerID != null && fchrVIPConsumerID != "")
                {
                    
                    if (2 == type)
                    {
                        // Each row is wrapped in its own IF NOT EXISTS ... BEGIN ... END keyed by
                        // consumer and fintU8VIPPointID, so running the same data again inserts
                        // nothing new.
                        strSql = strSql + "  if not exists(select 1 from VIPPointRecord with(nolock) where fchrVIPConsumerID='" + EscapeSql(fchrVIPConsumerID) + "' and ((" +
                            " fintU8VIPPointID='" + EscapeSql(strVipID) + "')  ) ) \r\n" +
                            "                          begin ";
                        strSql = strSql + "  insert Into dbo.VIPPointRecord \r\n" +
                            "                                    (fchrVIPPointRecordID,fchrVIPConsumerID,fchrCode,\r\n" +
                            "                                    fintPoint,flotMoney,fdtmLastModifyTime,fchrSource,fchrDesc,fchrRandNo,fdtmDate,fbitNegative,\r\n" +
                            "                                    fdtmAddTime,fintCalc1,fdtmValidDate,fbitU8Upload,fintU8VIPConsumerID,fintU8VIPPointID)";

                        strSql = strSql + "select  NEWID(),'" + EscapeSql(fchrVIPConsumerID) + "','" + EscapeSql(redcardtype) + "','" + EscapeSql(strpoint) + "','" + EscapeSql(changevalue) + "',GETDATE(),'" + EscapeSql(pointSource) + "','" + EscapeSql(memojson) + "',";



                        // The numeric flag is inserted unquoted, and fchrRandNo ties every row of
                        // this call to one batch key.
                        strSql = strSql + " '" + EscapeSql(fchrRandNo) + "','" + EscapeSql(memo) + "'," + u8isnegative + ", GETDATE()," + u8isnegative;

                        // An absent, empty or literal "null" effective_period stores SQL NULL in
                        // fdtmValidDate rather than a string.
                        if (backjson == null || backjson == "" || backjson == "null")
                        {
                            strSql = strSql + ",null";
                        }
                        else
                        {
                            strSql = strSql + ",'" + EscapeSql(backjson) + "'";
                        }


                        // fbitU8Upload is set to 1, fintU8VIPConsumerID to the mid and
                        // fintU8VIPPointID to the point id.
                        strSql = strSql + ",1,'" + EscapeSql(update_type) + "','" + EscapeSql(strVipID) + "'   end  ";

                    }

                    // Type 1 inserts have no per-row guard; the guard for this type is added
                    // around the whole batch after the loop.
                    if (1 == type)
                    {
                        strSql = strSql + "  insert Into dbo.VIPPointRecord \r\n" +
                        "                                    (fchrVIPPointRecordID,fchrVIPConsumerID,fchrCode,\r\n" +
                        "                                    fintPoint,flotMoney,fdtmLastModifyTime,fchrSource,fchrDesc,fchrRandNo,fdtmDate,fbitNegative,\r\n" +
                        "                                    fdtmAddTime,fintCalc1,fdtmValidDate,fbitU8Upload,fintU8VIPConsumerID,fintU8VIPPointID)";

                        strSql = strSql + "select  NEWID(),'" + EscapeSql(fchrVIPConsumerID) + "','" + EscapeSql(redcardtype) + "','" + EscapeSql(strpoint) + "','" + EscapeSql(changevalue) + "',GETDATE(),'" + EscapeSql(pointSource) + "','" + EscapeSql(memojson) + "',";



                        strSql = strSql + " '" + EscapeSql(fchrRandNo) + "','" + EscapeSql(memo) + "'," + u8isnegative + ", GETDATE()," + u8isnegative;

                        if (backjson == null || backjson == "" || backjson == "null")
                        {
                            strSql = strSql + ",null";
                        }
                        else
                        {
                            strSql = strSql + ",'" + EscapeSql(backjson) + "'";
                        }


                        strSql = strSql + ",1,'" + EscapeSql(update_type) + "','" + EscapeSql(strVipID) + "'  ";

                    }




                }

            }

            if (strSql != "" && 1 == type)  //更新执行
            {
                // The whole batch runs only if no record yet has fintU8VIPConsumerID equal to
                // update_type, which at this point holds the mid of the last node read. If that
                // member already has records, none of the batch is inserted.
                strSql = "  if not exists(select 1 from VIPPointRecord with(nolock) where fintU8VIPConsumerID='" + EscapeSql(update_type) + "' )  \r\n                    begin " + strSql + "\r\n                    end  \r\n                    ";
                DatabaseUtility.ExecuteScalar(strSql);
            }
            else if (strSql != "")
            {
                // The type 2 batch runs as built, with each insert already guarded; when no node
                // qualified, nothing is executed.
                DatabaseUtility.ExecuteScalar(strSql);
            }

            
        }



    }
