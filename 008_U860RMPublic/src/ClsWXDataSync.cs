/*
 * Runs a data sync that COM callers start through SynchBaseData, which resets ErrDesc, calls
 * getPageData with the caller's user info, then calls UpLoadWxVipConsumer. Any error text from the
 * upload is copied into ErrDesc, and RaiseError is called with this class's name as the source.
 * The private helpers prepare and send data for a remote platform. GetEAICode picks an
 * organization code from the database, and SendTaldaVelByPage turns a DataTable into JSON and
 * posts it with an access token. CreateBackQueryDetailXml wraps JSON in a ufinterface envelope,
 * and OnLineSend forwards XML to ClsWxOnLine. Failures come back through the ref ErrDesc parameter
 * rather than through the return value.
 */
using System;
using System.EnterpriseServices;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;

using System.IO;
using System.Xml;
using System.Data;
using System.Data.SqlClient;
using UFIDA.U8.DRP.Lib.Base;
using ADODB;
using UFIDA.U8.RM.Lib.Business.U8RM_TaldaVel;
using SystemApp = System;

namespace U860RM_Public
{
    namespace U860RM_Public
    {
        [
            ProgId("U860RM_Public.ClsWXDataSync"),
            ClassInterface(ClassInterfaceType.None),
            Guid(ClsWXDataSync.ClassId),
            ComClass(ClsWXDataSync.ClassId, ClsWXDataSync.InterfaceId, ClsWXDataSync.EventsId),
            Transaction(TransactionOption.NotSupported)]
        public partial class ClsWXDataSync : ServicedComponent, ClsWXDataSync._ClsWXDataSync
        {
            #region COM GUIDs

            // These  GUIDs provide the COM identity for this class 
            // and its COM interfaces. If you change them, existing 
            // clients will no longer be able to access the class.
            public const string ClassId = "A6EAE2F6-4231-4020-AA05-F2EA7AEBA7E6";
            public const string InterfaceId = "9914ED5A-7288-43bc-83EA-B46F29F29CFD";
            /// <summary>
            /// EventsId holds the same string as ClassId, not a separate identity.
            /// </summary>
            public const string EventsId = "A6EAE2F6-4231-4020-AA05-F2EA7AEBA7E6";
            #endregion

            #region 错误类型声明
            private const string ErrUnknown = "未知错误";
            #endregion

            #region 私有常量声明
            /// <summary>
            /// This is the source name that every error path in this class passes to
            /// UDRP_Helpers.RaiseError.
            /// </summary>
            private const string myUnhandledError = "U860RM_Public.ClsWXDataSync";
            private const string str_UF_RM_ID = "{B606004D-DEF6-4b11-B554-DF4B60380C33}";

            #endregion

            #region 私有变量声明

            private int PageSize;

            #endregion
            public ClsWXDataSync()
            {
                // The default page size is 500 rows.
                PageSize = 500;
            }



            /// <summary>
            /// The result variable is never assigned, so every path returns null, and callers can
            /// only tell success from failure by whether ErrDesc is empty.
            /// </summary>
            public object SynchBaseData(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
            {
                string strErr = null;
                object result = default(object);
                try
                {
                    ErrDesc = "";
                    strErr = "";

                    // UserInfo is passed by ref, so getPageData may change the value that the
                    // upload call below receives.
                    this.getPageData(ref UserInfo, ref ErrDesc);
                    //客户资料同步
                    object errObj = strErr;
                    // The upload reports errors through errObj, which starts as "", because the
                    // callee takes ref object; any non-empty text after converting back to string
                    // means failure.
                    UpLoadWxVipConsumer(UserInfo, StrInXML, ref StrOutXML, ref errObj);
                    strErr = SystemApp.Convert.ToString(errObj);
                    if (strErr != "")
                    {
                        if (strErr == "")
                        { ErrDesc = "系统错误：" + Information.Err().Description; }
                        else
                        { ErrDesc = Strings.Trim(strErr); }
                        // Source and procedure names go into locals because RaiseError takes them
                        // by ref.
                        string strSource = myUnhandledError;
                        string strProc = "SynchBaseData Function";
                        UDRP_Helpers.RaiseError(ref strSource, ref strProc);
                        return result;
                    }


                    return result;
                }
                catch (SystemApp.Exception ex)
               {
                    // If strErr already holds upload error text, its trimmed value wins over the
                    // exception message; otherwise ex.Message is reported with a system-error
                    // prefix.
                    if (strErr == "")
                    { ErrDesc = "系统错误：" + ex.Message; }
                    else
                    { ErrDesc = Strings.Trim(strErr); }
                    string strSource = myUnhandledError;
                    string strProc = "SynchBaseData Function";
                    UDRP_Helpers.RaiseError(ref strSource, ref strProc);
                    return result;
                }

            }

            /// <summary>
            /// Reads the first Organization row with fbitUseUE=1, under NOLOCK, and returns null
            /// when no such row exists or "" when an exception is caught.
            /// </summary>
            private object GetEAICode(SqlConnection Cnn)
            {
                try
                {
                    string fchrEAICode = null;
                    string strSql = "SELECT top 1 fchrOrgCode,fchrU8EAICode,fchrSupportSystem FROM dbo.Organization WITH(NOLOCK) WHERE fbitUseUE=1";
                    DataTable rstAIC = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn,strSql);
                    if (rstAIC != null && rstAIC.Rows.Count > 0)
                    {
                        // The comparison ignores case, so "DRP860" or "drp280" selects
                        // fchrU8EAICode, while any other system such as "drp861" falls back to
                        // fchrOrgCode.
                        if (rstAIC.Rows[0]["fchrSupportSystem"].ToString().ToLower() == "drp860" | rstAIC.Rows[0]["fchrSupportSystem"].ToString().ToLower() == "drp280")
                        {
                            fchrEAICode = rstAIC.Rows[0]["fchrU8EAICode"].ToString();
                        }
                        else
                        {
                            fchrEAICode = rstAIC.Rows[0]["fchrOrgCode"].ToString();
                        }
                    }

                    return fchrEAICode;

                }
                catch (SystemApp.Exception ex)
                {
                    string strErr = "";
                    if (Strings.Trim(strErr) == "")
                    { strErr = ex.Message; }
                    else
                    { strErr = SystemApp.Convert.ToString(strErr); }
                    string strSource = myUnhandledError;
                    string strProc = "GetEAICode Function";
                    UDRP_Helpers.RaiseError(ref strSource, ref strProc);
                    return "";

                }

            }

            /// <summary>
            /// 第二步 传易联平台
            /// </summary>
            private object SendTaldaVelByPage(string UserInfo, UETokInfo tokeinfo, DataTable SendInfo, ref object ErrDesc)
            {
                try
                {
                    // Adding SendInfo to a new DataSet lets GetXml wrap the rows in dataset and
                    // table elements, which Json.NET then converts to JSON; Add throws if the
                    // table already belongs to another DataSet.
                    XmlDocument xmldoc = new XmlDocument();
                    System.IO.StringWriter writer = new System.IO.StringWriter();
                    DataSet Ds = new DataSet();
                    TaldaVelSet taldavelSet = new TaldaVelSet();
                    Ds.Tables.Add(SendInfo);
                    SendInfo.WriteXml(writer); 
                    string jsondata = Ds.GetXml(); 

                    xmldoc.LoadXml(jsondata);
                    string strJosn = Newtonsoft.Json.JsonConvert.SerializeXmlNode(xmldoc);

                    string strErrDesc = SystemApp.Convert.ToString(ErrDesc);
                    // ErrDesc is copied to a string for each ref-string call and copied back
                    // afterwards, so an error from the IP lookup can be replaced by the post's
                    // error.
                    string IP = taldavelSet.getTaldaVelIP(UserInfo, ref strErrDesc);
                    ErrDesc = strErrDesc;
                    string strRet = null;
                    // With zero rows nothing is posted and null is returned, although the IP
                    // lookup has already run.
                    if (SendInfo.Rows.Count > 0)
                    {
                        // The fixed offsets drop a 24-character wrapper prefix and the two closing
                        // braces; for example, {"NewDataSet":{"Table1": is exactly 24 characters,
                        // leaving only the row value.
                        strJosn = strJosn.Substring(24, (strJosn.Length - 26));
                        // Json.NET turns a single repeated XML element into an object rather than
                        // an array, so brackets are added to send a JSON array.
                        if (strJosn.IndexOf("[") < 0)
                        {
                            strJosn = "[" + strJosn + "]";
                        }
                        // The URL joins the configured IP, the batch-upload interface name and the
                        // access token as a query string; the secret goes to UEPostToServer
                        // separately.
                        string strUpUrl = IP + UFIDA.U8.RM.Lib.Business.U8RM_TaldaVel.TaldaVelInterFaceName.ylordbatchupload + "?access_token=" + tokeinfo.Fchraccesstoken;
                        strErrDesc = SystemApp.Convert.ToString(ErrDesc);
                        strRet = taldavelSet.UEPostToServer(strUpUrl, strJosn, tokeinfo.FchrSecret, ref strErrDesc);
                        ErrDesc = strErrDesc;
                    }
                    SendInfo = null;
                    Ds = null;
                    jsondata = "";
                    xmldoc = null;

                    return strRet;
                }
                catch (SystemApp.Exception ex)
                {
                    string strErr = "";
                    if (Strings.Trim(strErr) == "")
                    { ErrDesc = "系统错误：" + ex.Message; }
                    else
                    { ErrDesc = Strings.Trim(strErr); }
                    string strSource = myUnhandledError;
                    string strProc = "SendTaldaVelByPage Function";
                    UDRP_Helpers.RaiseError(ref strSource, ref strProc);
                    return null;

                }
 
            }

            /// <summary>
            /// 生成交易请求
            /// </summary>
            private object CreateBackQueryDetailXml(string sender, string strContent, ref object ErrDesc)
            {

                // sender and strContent are inserted verbatim, so sender must not contain a single
                // quote, and strContent must be valid JSON without the sequence that ends a CDATA
                // section.
                try
                {
                    string strXml = "";
                    strXml = "<?xml version='1.0' encoding='utf-8'?> ";
                    strXml += "    <ufinterface  sender='" + sender + "' receiver='u8'  roottag='VM_yilianpost' proc='query'  maxdataitems='2000'  needpage='' codeexchanged='n' paginate='0'>  ";
                    strXml += "     <![CDATA[{\"apiname\":\"taldavel.members.traderecord.add\",\"parames\":{\"jsonData\":";
                    strXml += strContent;
                    strXml += "}}]]> ";
                    strXml += " </ufinterface>";

                    return strXml;
                }
                catch (SystemApp.Exception ex)
                {
                    string strErr = "";
                    if (Strings.Trim(strErr) == "")
                    { ErrDesc = "系统错误：" + ex.Message; }
                    else
                    { ErrDesc = Strings.Trim(strErr); }
                    string strSource = myUnhandledError;
                    string strProc = "CreateBackQueryDetailXml Function";
                    UDRP_Helpers.RaiseError(ref strSource, ref strProc);
                    return null;

                }

            }
            /// <summary>
            /// Sends InXML through ClsWxOnLine.CallWxOnLine and returns null on every path; an
            /// empty PageErr after the call means success.
            /// </summary>
            private object OnLineSend(string UserInfo, string HandlerID, string InXML, ref object ErrDesc)
            {
                string returnvalue = "";
                try
                {
                    object result = null;
                    ClsWxOnLine l_Wx = new ClsWxOnLine();
                    XmlDocument xmldoc = new XmlDocument();
                    String StrOutXML;
                    object PageErr;
                    string InXML1;
                    InXML1 = InXML;
                    PageErr = "";
                    StrOutXML = "";
                 
                    l_Wx.CallWxOnLine(UserInfo, HandlerID, InXML1, ref StrOutXML, ref PageErr);
                    returnvalue = SystemApp.Convert.ToString(PageErr);
                    if (returnvalue == "")
                    {
                        xmldoc = null;
                        return result;
                    }
                    if (returnvalue == "")
                    { ErrDesc = "系统错误：" + Information.Err().Description; }
                    else
                    { ErrDesc = Strings.Trim(returnvalue); }
                    // Errors from this method are reported to RaiseError under the procedure name
                    // "SendByPage Function".
                    string strSource = myUnhandledError;
                    string strProc = "SendByPage Function";
                    UDRP_Helpers.RaiseError(ref strSource, ref strProc);
                    return result;
                }
                catch (SystemApp.Exception ex)
                {
                    // returnvalue keeps any error text from CallWxOnLine when the exception arises
                    // after that call returns, and it is preferred over ex.Message.
                    if (returnvalue == "")
                    { ErrDesc = "系统错误：" + ex.Message; }
                    else
                    { ErrDesc = Strings.Trim(returnvalue); }
                    string strSource = myUnhandledError;
                    string strProc = "SendByPage Function";
                    UDRP_Helpers.RaiseError(ref strSource, ref strProc);
                    return null;

                }

            }
           
         

            private object CreateSynchDataSql(SqlConnection Cnn,object arr, ref string OutSql, ref object ErrDesc)
            {
                return null;
            }


            public void OnErrProc(string UserInfo, object strInXML, object strOutXML, object errDesc)
            {
               
            }
            #region ServicedComponent 重写成员
            protected override void Activate()
            {
            }

            /// <summary>
            /// Returning false keeps COM+ from pooling instances, so each object begins with the
            /// state its constructor sets.
            /// </summary>
            protected override bool CanBePooled()
            {
                return false;
            }

            protected override void Deactivate()
            {
            }


            #endregion

            /// <summary>
            /// Late-bound COM clients call members by these DispId numbers, so renumbering or
            /// reusing one breaks existing callers.
            /// </summary>
            [Guid(ClsWXDataSync.InterfaceId), ComVisible(true)]
            public interface _ClsWXDataSync
            {
                [DispId(1)]
                object SynchBaseData(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc);

                [DispId(2)]
                object getPageData(ref string UserInfo, ref object ErrDesc);

                [DispId(3)]
                object SynchSaleData(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc);

                [DispId(4)]
                void OnErrProc(string UserInfo, object strInXML, object strOutXML, object errDesc);
            }
        }
    }
}
