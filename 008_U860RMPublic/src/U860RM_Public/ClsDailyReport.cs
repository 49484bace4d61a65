/*
 * Implements a COM+ transactional component that saves daily business reports sent as XML.
 * SaveReceipt gets a connection string from a late-bound login object and prepares the incoming
 * XML: it stamps the organisation ID on every account node, generates a report number for new
 * reports and checks whether existing ones are audited. It then passes the XML to a late-bound
 * save object and the save output to SaveBalanceInfo. The private helpers read settlement and
 * serial-number details from row XML into nested arrays, delete or insert child and head rows over
 * ADODB with positional parameters, and turn a settlement recordset back into grouped XML.
 * Problems are reported through ErrDesc or a ref error string, where an empty string means
 * success, and the writing helpers vote on the shared transaction with SetComplete or SetAbort.
 */
using System;
using System.Linq;
using System.EnterpriseServices;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using ADODB;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using UFIDA.U8.DRP.Lib.Base.Common.UData;
using MSXML2;
using System.Data;

namespace U860RM_Public.U860RM_Public
{
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.ProgId("U860RM_Public.ClsDailyReport")]
    [System.Runtime.InteropServices.Guid("66BEDDE6-EC32-424A-B173-19E6C2968791")]
    [System.EnterpriseServices.Transaction(System.EnterpriseServices.TransactionOption.Required)]
    [Microsoft.VisualBasic.ComClass("66BEDDE6-EC32-424A-B173-19E6C2968791", "E7CD5CFE-A905-475F-B2E5-A63DD107A9E9", "66BEDDE6-EC32-424A-B173-19E6C2968791")]
    public partial class ClsDailyReport : System.EnterpriseServices.ServicedComponent, ClsDailyReport._ClsDailyReport
    {
		/// <summary>
		/// These are the COM registration identifiers. ClassId and EventsId repeat the class Guid,
		/// and InterfaceId repeats the dispatch interface Guid. Any change here must also be made
		/// in the Guid and ComClass attributes above, or registration and the attributes will
		/// disagree.
		/// </summary>
		public const string ClassId = "66BEDDE6-EC32-424A-B173-19E6C2968791";
		public const string InterfaceId = "E7CD5CFE-A905-475F-B2E5-A63DD107A9E9";
		public const string EventsId = "66BEDDE6-EC32-424A-B173-19E6C2968791";


        #region 在cs文件里必须要定义这个接口，然后类实现该接口
        /// <summary>
        /// This is the dispatch interface that COM clients bind to. Because the class uses
        /// ClassInterfaceType.None, only the members declared here are exposed. The fixed DispId
        /// values must stay stable so that late-bound callers keep reaching the same methods.
        /// </summary>
        [System.Runtime.InteropServices.Guid("E7CD5CFE-A905-475F-B2E5-A63DD107A9E9")]
		[System.Runtime.InteropServices.ComVisible(true)]
		public interface _ClsDailyReport
        {
            [System.Runtime.InteropServices.DispId(1)]
            object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);
            /// <summary>
            /// This member takes a SqlConnection that is already open, so SaveReceipt passes the
            /// connection it opened rather than having the method open its own.
            /// </summary>
            [System.Runtime.InteropServices.DispId(2)]
            object GetDailyReportNO(System.Data.SqlClient.SqlConnection Cnn, object inXML, ref object outXml, ref object ErrDesc);
            [System.Runtime.InteropServices.DispId(3)]
            object SaveSerialNumber(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
            [System.Runtime.InteropServices.DispId(4)]
            object DeleteReceipt(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
            [System.Runtime.InteropServices.DispId(5)]
            object SaveBalanceInfo(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
            [System.Runtime.InteropServices.DispId(6)]
            object GetBalanceInfo(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);

        }
        #endregion

        #region Implementation of ClassInterface _ClsDailyReport

        private const string ErrUnknown = "未知错误";
        /// <summary>
        /// Passed as the error source to UDRP_Helpers.RaiseError by SaveReceipt, getXMLCard and
        /// getXMLSerialNO.
        /// </summary>
        private const string myUnhandledError = "U860RM_Public.ClsDailyReport";

        /// <summary>
        /// COM+ creates instances through this parameterless constructor. The class has no instance
        /// fields, so each call builds all the objects it needs.
        /// </summary>
        public ClsDailyReport()
        { 
         
        }

        /// <summary>
        /// Saves one daily report given as XML. The outcome travels through the ref parameters:
        /// ErrDesc is empty on success, and strOutXML ends up holding whatever the save object and
        /// then SaveBalanceInfo write to it. UserInfo identifies the caller and is passed to the
        /// login object, GetOrgID and Save in turn.
        /// </summary>
        public object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            // This value is never assigned, so callers always receive null and must read ErrDesc
            // to learn the result.
            object functionReturnValue = null;
            // Resets the VB Err object so that Err().Description, used as a fallback message
            // below, reflects only errors raised during this call.
            ProjectData.ClearProjectError();

            bool blnAuditted = false;
            ClsReceipt objSource = null;
            SqlConnection Cnn = null;
            Int16 i = 0;
            
            MSXML2.IXMLDOMNodeList NodeList = null;
            object Obj = null;
            MSXML2.IXMLDOMElement NodeXml = null;
            object objU8Login = null;

            string strOrgID = null;
            string strConn = null;
            
            string strDailyReportID = null;
            string strDailyReportNO = null;
            string strStoreID = null;
            string strBizDate = null;
            string strErr = null;
            string strSource = null;
            string strMessage = null;
            object[] arrArgs = null;
            bool[] arrCopyBack = null;
            MSXML2.DOMDocument objDom = default(MSXML2.DOMDocument);
            try
            {
                // Both objects are late-bound COM objects created by ProgID. Their method names
                // (getConn_NET, Save) are resolved at run time, so a wrong name shows up only as
                // an exception in the catch block.
                Obj = Interaction.CreateObject("U8DRP_Template.SaveC", "");
                objSource = new ClsReceipt();
               
                objDom = new MSXML2.DOMDocumentClass();
                objU8Login = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                // The arguments for getConn_NET are UserInfo, two empty strings and ErrDesc.
                // Before the call the copy-back flags mark which slots may be written back.
                // Afterwards the late binder leaves a flag true only where the callee took that
                // argument by reference, and those slots are copied back into the locals.
                arrArgs = new object[] { UserInfo, "", "", ErrDesc };
                arrCopyBack = new bool[] { true, false, false, true };
                object objConn = NewLateBinding.LateGet(objU8Login, null, "getConn_NET", arrArgs, null, null, arrCopyBack);
                if (arrCopyBack[0])
                    UserInfo = Conversions.ToString(arrArgs[0]);
                if (arrCopyBack[3])
                    ErrDesc = arrArgs[3];
                // The login object returns the connection string, which is used to build and open
                // the SqlConnection. That same open connection is later used by GetDailyReportNO
                // and IfAuditted.
                strConn = Conversions.ToString(objConn);
                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(strConn);
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);

                // A non-empty ErrDesc at this point means the login object reported a failure. The
                // method drops its references, raises the error with a "SaveDailyReport Function"
                // prefix, votes to abort and returns before any XML is read.
                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    Cnn = null;
                    objDom = null;
                    Obj = null;
                    NodeList = null;
                    NodeXml = null;
                    objU8Login = null;

                    // Falls back to the VB Err description only when ErrDesc holds nothing but
                    // blanks after trimming.
                    if (Operators.CompareString(Strings.Trim(Conversions.ToString(ErrDesc)), "", false) == 0)
                        ErrDesc = Information.Err().Description;
                    strSource = myUnhandledError;
                    strMessage = "SaveDailyReport Function" + ErrDesc.ToString();
                    UDRP_Helpers.RaiseError(ref strSource, ref strMessage);
                    SetAbort();
                    return functionReturnValue;
                }

                // Input that does not parse is recorded as a parameter error. Execution then skips
                // straight to the common close-and-vote path below, which aborts because ErrDesc
                // is no longer empty.
                if (!objDom.loadXML(Conversions.ToString(strInXml)))
                {
                    ErrDesc = "传入的参数错误！";
                }
                else
                {
                    strErr = Conversions.ToString(ErrDesc);
                    // GetOrgID works on a string copy of the error text, so the result is copied
                    // back into ErrDesc. This keeps ErrDesc the single flag that every later step
                    // tests.
                    strOrgID = UDRP_Helpers.GetOrgID(UserInfo, ref strErr);
                    ErrDesc = strErr;
                    if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                    {
                        // Input wrapped as root/Data is reloaded with Data as the document
                        // element. This lets the Data/Head/Row paths below resolve for both
                        // wrapped and unwrapped input.
                        NodeXml = (MSXML2.IXMLDOMElement)objDom.selectSingleNode("root/Data");
                        if (NodeXml != null)
                            objDom.loadXML(NodeXml.xml);

                        // getElementsByTagName searches all descendants. Every fchrAccountID
                        // element, in the head and in the detail rows alike, therefore gets the
                        // organisation ID as its Value, replacing whatever the caller sent.
                        NodeList = objDom.getElementsByTagName("fchrAccountID"); //头表缺省值以及表头历史营业日报单号一致性处理
                        for (i = 0; i <= NodeList.length - 1; i++)
                        {                      
                            NodeXml = (MSXML2.IXMLDOMElement)NodeList.get_item(i);
                            NodeXml.setAttribute("Value", strOrgID);
                        }
                    
                        // A missing Value attribute comes back as DBNull and becomes an empty
                        // string. IIf evaluates both branches, so getAttribute runs twice. If the
                        // fchrDailyReportID element itself is absent, NodeXml is null and the next
                        // line throws into the catch block. An empty report ID marks a new report.
                        NodeXml = (MSXML2.IXMLDOMElement)objDom.selectSingleNode("Data/Head/Row/fchrDailyReportID");
                        strDailyReportID = Conversions.ToString(Interaction.IIf(Information.IsDBNull(NodeXml.getAttribute("Value")), "", NodeXml.getAttribute("Value")));

                        //营业日报单号自动生成
                        if (Operators.CompareString(strDailyReportID, "", false) == 0)
                        {
                            // GetDailyReportNO reads the business date from the original strInXml,
                            // not from objDom. It also writes a NewNO fragment to strOutXML, which
                            // the Save call below may overwrite. The head fchrDailyReportNO is
                            // filled only when number generation left ErrDesc empty; otherwise the
                            // error flows on to the abort path.
                            strDailyReportNO = Conversions.ToString(GetDailyReportNO(Cnn, strInXml, ref strOutXML, ref ErrDesc));
                            if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                            {
                                NodeXml = (MSXML2.IXMLDOMElement)objDom.selectSingleNode("Data/Head/Row/fchrDailyReportNO");
                                NodeXml.setAttribute("Value", strDailyReportNO);
                            }
                        }

                        //判断当前营业日报单号是否已经审核过
                        if (Operators.CompareString(Strings.Trim(strDailyReportID), "", false) != 0)
                        {
                            NodeXml = (MSXML2.IXMLDOMElement)objDom.selectSingleNode("Data/Head/Row/fdtmAuditDate");
                            strBizDate = Conversions.ToString(Interaction.IIf(Information.IsDBNull(NodeXml.getAttribute("Value")), "", NodeXml.getAttribute("Value")));
                            if (Operators.CompareString(Strings.Trim(strBizDate), "0", false) != 0)
                            {
                                strErr = Conversions.ToString(ErrDesc);
                                // IfAuditted also sets an error when the report ID does not exist.
                                // Through ErrDesc that error stops the save in the same way an
                                // audited report does.
                                blnAuditted = IfAuditted(Cnn, strOrgID, strDailyReportID, ref strErr);
                                ErrDesc = strErr;

                                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false) && blnAuditted)
                                {
                                    ErrDesc = "该营业日报单据已经审核，不能修改！";
                                }
                            }
                        }

                        // Save runs only when no earlier step (organisation lookup, number
                        // generation or audit check) has put text in ErrDesc.
                        if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                        {
                            NodeXml = (MSXML2.IXMLDOMElement)objDom.selectSingleNode("Data/Head/Row/fchrStoreID");
                            strStoreID = Conversions.ToString(Interaction.IIf(Information.IsDBNull(NodeXml.getAttribute("Value")), "", NodeXml.getAttribute("Value")));
                   
                            NodeXml = (MSXML2.IXMLDOMElement)objDom.selectSingleNode("Data/Head/Row/fdtmDate");
                            strBizDate = Conversions.ToString(Interaction.IIf(Information.IsDBNull(NodeXml.getAttribute("Value")), "", NodeXml.getAttribute("Value")));

                            NodeList = null;
                            NodeXml = null;

                            // Slot 1 holds objDom.xml, an expression rather than a variable, so
                            // its copy-back flag stays false. UserInfo, strOutXML and ErrDesc can
                            // all come back from Save.
                            arrArgs = new object[] { UserInfo, objDom.xml, strOutXML, ErrDesc };
                            arrCopyBack = new bool[] { true, false, true, true };
                            NewLateBinding.LateCall(Obj, null, "Save", arrArgs, null, null, arrCopyBack, true);
                            if (arrCopyBack[0])
                                UserInfo = Conversions.ToString(arrArgs[0]);
                            if (arrCopyBack[2])
                                strOutXML = arrArgs[2];
                            if (arrCopyBack[3])
                                ErrDesc = arrArgs[3];

                            // After a successful save, the save object's output XML becomes the
                            // input of SaveBalanceInfo. The same strOutXML and ErrDesc then
                            // receive its results, so a balance failure still aborts the whole
                            // save.
                            if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                            {
                                SaveBalanceInfo(UserInfo, strOutXML, ref strOutXML, ref ErrDesc);
                            }
                        }
                    }
                }
                                
                objDom = null;
                Obj = null;
                NodeXml = null;
                objU8Login = null;

                // The connection is closed before the transaction vote on every path that reaches
                // this point, including the parse, audit and save failures above.
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);

                // This is the final vote. Any non-empty ErrDesc aborts the COM+ transaction and is
                // raised through RaiseError with the "SaveDailyReport Function" prefix; otherwise
                // the transaction is marked complete.
                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                    strSource = myUnhandledError;
                    strMessage = "SaveDailyReport Function" + ErrDesc.ToString();
                    UDRP_Helpers.RaiseError(ref strSource, ref strMessage);
                }
                else SetComplete();
            }
            catch (Exception exc)
            {
                // SetProjectError loads the caught exception into the VB Err object, so
                // Err().Description below returns the exception's message.
                ProjectData.SetProjectError(exc);
                Cnn = null;
                objDom = null;
                Obj = null;
                NodeList = null;
                NodeXml = null;
                objU8Login = null;


				// A message already present in ErrDesc takes precedence over the exception text.
				// The exception's description is used only when ErrDesc is blank.
				if (Operators.CompareString(Strings.Trim(Conversions.ToString(ErrDesc)), "", false) == 0)
					ErrDesc = Information.Err().Description;
                strSource = myUnhandledError;
                strMessage = "SaveDailyReport Function" + ErrDesc.ToString();
                UDRP_Helpers.RaiseError(ref strSource, ref strMessage);
                SetAbort();
                ProjectData.ClearProjectError();
            }
        
            return functionReturnValue;

        }
        
        /// <summary>
        /// 获取营业日报单号
        /// </summary>
        /// <param name="Cnn">连接服务</param>
        /// <param name="inXML">接受的XML数据</param>
        /// <param name="outXml">需要传出的XML数据</param>
        /// <param name="ErrDesc">错误内容</param>
        /// <returns></returns>
        public object GetDailyReportNO(System.Data.SqlClient.SqlConnection Cnn, object inXML, ref object outXml, ref object ErrDesc)
        {
            // Builds the next report number as "DR" followed by the business date as yyyyMMdd and
            // a four-digit counter. The head fdtmDate Value is parsed with DateTime.Parse, so a
            // missing or unparseable date throws into the catch block.
            ProjectData.ClearProjectError();

            DataTable rs;
            object functionReturnValue = null;
            
            try
            {
                Int16 sngBillCounter = 0;
                string strLastNO = null;
                DOMDocument objDom = new DOMDocumentClass();
                objDom.loadXML(Conversions.ToString(inXML));
                IXMLDOMElement NodeXml = (IXMLDOMElement)objDom.selectSingleNode("Data/Head/Row/fdtmDate");
                string strDate = DateTime.Parse(Conversions.ToString(NodeXml.getAttribute("Value"))).ToString("yyyyMMdd");

                // RIGHT(number, 12) keeps the date plus the counter, and LEFT(..., 8) keeps just
                // the date. The query therefore returns the highest number already stored for the
                // same business date. NOLOCK reads without shared locks, so uncommitted rows are
                // included in the search.
                string strSQL = "SELECT TOP 1 fchrDailyReportNO FROM DailyReport WITH (NOLOCK) WHERE LEFT(RIGHT(fchrDailyReportNO, 12),8)='" + strDate + "' ORDER BY fchrDailyReportNO DESC";
                rs = UDataProvider.GetTable(Cnn, strSQL);
                // When no row exists for the date, or its number is null, the counter starts from
                // zero.
                if (rs.Rows.Count == 0)
                {
                    sngBillCounter = 0;
                }
                else
                {
                    if (Information.IsDBNull(rs.Rows[0]["fchrDailyReportNO"]))
                    {
                        sngBillCounter = 0;
                    }
                    else
                    {
                        strLastNO = rs.Rows[0]["fchrDailyReportNO"].ToString();
                        // The last four characters are the counter. For example, a stored number
                        // ending in 0007 gives 7. A non-numeric tail makes ToShort throw into the
                        // catch block.
                        strLastNO = Strings.Right(strLastNO, 4);
                        sngBillCounter = Conversions.ToShort(strLastNO);
                    }
                }    
                   
                // Adds one and pads the counter to four digits: 7 becomes "8", then "0008", giving
                // "DR" + yyyyMMdd + "0008". PadLeft leaves a counter of four or more digits
                // unchanged.
                string currBillCounter = (sngBillCounter + 1).ToString();
                if (currBillCounter.Length < 4)
                {
                            currBillCounter = currBillCounter.PadLeft(4, '0');
                }
                string strNewDailyReportNO = "DR" + strDate + currBillCounter;
                // outXml carries the new number in a NewNO attribute, while the return value is
                // the bare number that SaveReceipt writes into the head.
                outXml = "<Data NewNO='" + strNewDailyReportNO + "'>";
                functionReturnValue = strNewDailyReportNO;
                rs = null;
            }
            catch (Exception exc)
            {
                // On any failure the method returns an empty number, ErrDesc holds the VB error
                // text, and outXml reports both. This method never votes on the transaction
                // itself.
                ProjectData.SetProjectError(exc);
                rs = null;
                ErrDesc = Information.Err().Description;
                outXml = "<Data NewNO='' ErrDesc='" + ErrDesc + "'>";
                functionReturnValue = "";
                ProjectData.ClearProjectError();
		    }

            return functionReturnValue;
        }
        
        /// <summary>
        /// 判断指定的营业日报单据是否已经被审核
        /// </summary>
        /// <param name="Conn">连接</param>
        /// <param name="AccountID">账套ID</param>
        /// <param name="ReceiptID">营业日报单ID</param>
        /// <param name="strErr">错误内容</param>
        /// <returns></returns>
        private bool IfAuditted(SqlConnection Conn, string AccountID, string ReceiptID, ref string strErr)
        {
            // Returns true only when the report's fchrAuditState, trimmed, equals "1"; a null
            // state counts as "0". A missing report returns false but also sets strErr, so callers
            // must check strErr as well as the result.
            ProjectData.ClearProjectError();
            DataTable rs;
            bool functionReturnValue = false;

            try
            {
                string strSQL = null;
	            string strSource = null;

                // Unlike the ADODB helpers, this query runs on the SqlClient connection with named
                // parameters. Null IDs are sent as empty strings instead of DBNull.
                strSQL = "Select top 1 fchrAuditState FROM DailyReport WITH (NOLOCK) WHERE fchrAccountID=@AccountID AND fchrDailyReportID=@ReceiptID";
                SqlCommand Cmd = new SqlCommand(strSQL, Conn);
                Cmd.Parameters.AddWithValue("@AccountID", AccountID ?? "");
                Cmd.Parameters.AddWithValue("@ReceiptID", ReceiptID ?? "");
                rs = new DataTable();
                // SqlDataAdapter.Fill opens and closes the connection itself only when it is
                // closed; SaveReceipt passes a connection that is already open.
                new SqlDataAdapter(Cmd).Fill(rs);
	            if (rs.Rows.Count == 0)
	            {
		            strErr = "该营业日报单据不存在，请重新确认！";
		            functionReturnValue = false;
		        }
		        else
		        {
		            if (Information.IsDBNull(rs.Rows[0]["fchrAuditState"]))
			            strSource  = "0";
			        else
			            strSource = rs.Rows[0]["fchrAuditState"].ToString();
			        if (Operators.CompareString(Strings.Trim(strSource), "1", false) == 0)
			            functionReturnValue = true;
		            else 
		                functionReturnValue = false;
		        }
            }
            catch (Exception exc)
            {

                ProjectData.SetProjectError(exc);   
                functionReturnValue = false;
		        // A message already in strErr is kept. The generic text with the exception detail
		        // is written only when strErr is blank.
		        if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
		        {
			        strErr = "内部错误：判断门店营业日报是否可以删除失败！" + "\r\n详细信息：" + Information.Err().Description;
		        }
                ProjectData.ClearProjectError();
            }
            return functionReturnValue;
        }

        /// <summary>
        /// 判断指定的行数据库中的时间戳是否与当前的时间戳一致
        /// </summary>
        /// <param name="Conn">连接</param>
        /// <param name="AccountID">账套ID</param>
        /// <param name="ReceiptID">营业日报单ID</param>
        /// <param name="strTimeStamp">行时间戳</param>
        /// <param name="strErr">错误内容</param>
        /// <returns></returns>
        private bool CheckTimeStamp(ADODB.Connection Conn, string AccountID, string ReceiptID, string strTimeStamp, ref string strErr)
        {
            // Performs an optimistic-concurrency check by comparing the stored fchrTimeStamp,
            // trimmed, with strTimeStamp exactly and untrimmed. A missing row or a null stamp
            // compares as an empty string, so it matches only an empty strTimeStamp. A mismatch
            // returns false with a message asking the user to retry.
            ProjectData.ClearProjectError();

            bool functionReturnValue = false;
            ADODB.Command Cmd = null;
            ADODB.Recordset rs;
            try
            {
                string strSQL = null;
                string strSource = null;
                object objAffected = null;
                object objParams = Type.Missing;

                strSQL = "Select top 1 fchrTimeStamp FROM DailyReport WITH (NOLOCK) WHERE fchrDailyReportID=? AND fchrAccountID=?";

                Cmd = new CommandClass();
                Cmd.let_ActiveConnection(Conn);
                Cmd.CommandType = CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                // Positional ? parameters bind in the order they are appended, so ReceiptID must
                // come before AccountID to match the WHERE clause.
                AddTextParameter(Cmd, ReceiptID);
                AddTextParameter(Cmd, AccountID);
                // An options value of -1 is adOptionUnspecified, which lets ADODB choose how to
                // run the text command. The returned recordset is forward-read once here.
                rs = Cmd.Execute(out objAffected, ref objParams, -1);

                if (rs.EOF)
                    strSource = "";
                else if (Information.IsDBNull(rs.Fields["fchrTimeStamp"].Value))
                    strSource = "";
                else
                    strSource = Strings.Trim(Conversions.ToString(rs.Fields["fchrTimeStamp"].Value));
                if (Operators.CompareString(strSource, strTimeStamp, false) == 0)
                {
                    functionReturnValue = true;
                    Cmd = null;
                    rs = null;
                    return functionReturnValue;
                }
                functionReturnValue = false;
                strErr = "该记录时间戳不一致，可能已经有其他用户进行了操作，请重新操作！";
                Cmd = null;
                rs = null;
                return functionReturnValue;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cmd = null;
                rs = null;
                functionReturnValue = false;
                // The generic message is written only when strErr is blank, so an earlier message
                // from the caller survives.
                if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
                {
                    strErr = "内部错误：判断时间戳是否不一致失败！" + "\r\n详细信息：" + Information.Err().Description;
                }
                ProjectData.ClearProjectError();
                return functionReturnValue;
            }
        
        }
        
        /// <summary>
        /// 获取Xml信息
        /// </summary>
        /// <param name="Row">营业收入单行数据</param>
        /// <param name="strFlag">返回状态值，“1”表名存在数据</param>
        /// <param name="strErr">反馈错误信息</param>
        /// <param name="arrDetail">反馈需要保存的行数据集合</param>
        /// <returns></returns>
        private object getXMLCard(ref MSXML2.IXMLDOMElement Row, ref string strFlag, ref string strErr, ref object arrDetail)
        {
            // Reads the settlement rows of one report line. Results come back only through the ref
            // parameters, and the return value stays null. strFlag is "2" when the line has
            // RowState 2, "1" when at least one settlement row was collected, and "0" otherwise.
            // Each entry of arrDetail is a five-element array: settle ID, bank, account number,
            // note number and money.
            ProjectData.ClearProjectError();

            object functionReturnValue = null;

            double dblMoney;
            object arrTemp = null;
            int i;

            MSXML2.IXMLDOMElement xml = null;
            MSXML2.IXMLDOMNodeList NodeList = null;

            string strRowState = null;
            string strTemp = null;
            string strSetID = null;

            MSXML2.IXMLDOMElement TmpXml = default(MSXML2.IXMLDOMElement);

            try
            {
                arrDetail = new object[1];

                arrTemp = new object[5];

                strFlag = "0";


                // ConditionalCompareObjectEqual compares loosely, so a RowState attribute of "2"
                // matches the number 2. Such a line skips the settlement lookup, and arrDetail
                // keeps its single empty slot.
                if (Operators.ConditionalCompareObjectEqual(Row.getAttribute("RowState"), 2, false))
                {
                    strFlag = Conversions.ToString(2);
                }
                else
                {
                    // Only the first fchrBalanceInfo element under the line is read. If there is
                    // none, xml is null and the next call throws into the catch block.
                    xml = (MSXML2.IXMLDOMElement)Row.getElementsByTagName("fchrBalanceInfo").get_item(0); //结算信息表头
                    NodeList = xml.getElementsByTagName("Row");

                    for (i = 0; i <= NodeList.length - 1; i++)
                    {

                        arrTemp = new object[5];
                        xml = (MSXML2.IXMLDOMElement)NodeList.get_item(i);
                        // A missing RowState attribute counts as "0".
                        strRowState = Conversions.ToString(Interaction.IIf(Information.IsDBNull(xml.getAttribute("RowState")), "0", xml.getAttribute("RowState")));
                        TmpXml = (MSXML2.IXMLDOMElement)xml.getElementsByTagName("fchrSettleID").get_item(0);

                        if (TmpXml == null)
                            strSetID = "";
                        else
                            strSetID = Conversions.ToString(Interaction.IIf(Information.IsDBNull(TmpXml.getAttribute("Value")), "", TmpXml.getAttribute("Value")));

                        // A settlement row is collected only if it has a settle ID and its
                        // RowState is not "2". The non-short-circuit & evaluates both comparisons.
                        if (Operators.CompareString(strSetID, "", false) != 0 & Operators.CompareString(strRowState, "2", false) != 0)
                        {
                            strFlag = "1";

                            NewLateBinding.LateIndexSet(arrTemp, new object[] { 0, strSetID }, null);
                            TmpXml = (MSXML2.IXMLDOMElement)xml.getElementsByTagName("fchrBank").get_item(0);
                            if (TmpXml == null)
                                strTemp = "";
                            else
                                strTemp = Conversions.ToString(Interaction.IIf(Information.IsDBNull(TmpXml.getAttribute("Value")), "", TmpXml.getAttribute("Value")));
                            NewLateBinding.LateIndexSet(arrTemp, new object[] { 1, strTemp }, null);
                            TmpXml = (MSXML2.IXMLDOMElement)xml.getElementsByTagName("fchrAccountNo").get_item(0);
                            if (TmpXml == null)
                                strTemp = "";
                            else
                                strTemp = Conversions.ToString(Interaction.IIf(Information.IsDBNull(TmpXml.getAttribute("Value")), "", TmpXml.getAttribute("Value")));
                            NewLateBinding.LateIndexSet(arrTemp, new object[] { 2, strTemp }, null);
                            TmpXml = (MSXML2.IXMLDOMElement)xml.getElementsByTagName("fchrNoteNo").get_item(0);
                            if (TmpXml == null)
                                strTemp = "";
                            else
                                strTemp = Conversions.ToString(Interaction.IIf(Information.IsDBNull(TmpXml.getAttribute("Value")), "", TmpXml.getAttribute("Value")));
                            NewLateBinding.LateIndexSet(arrTemp, new object[] { 3, strTemp }, null);
                            TmpXml = (MSXML2.IXMLDOMElement)xml.getElementsByTagName("flotMoney").get_item(0);
                            if (TmpXml == null)
                                strTemp = "";
                            else
                                strTemp = Conversions.ToString(Interaction.IIf(Information.IsDBNull(TmpXml.getAttribute("Value")), "", TmpXml.getAttribute("Value")));
                            // Money is rounded to two decimals by formatting it and parsing it
                            // back. For example, 3.14159 becomes "3.14" and then 3.14. A blank
                            // amount becomes 0.
                            if (Operators.CompareString(Strings.Trim(strTemp), "", false) != 0)
                            {
                                dblMoney = Conversions.ToDouble(strTemp);
                                strTemp = Strings.FormatNumber(dblMoney, 2, TriState.True, TriState.UseDefault, TriState.UseDefault);
                                dblMoney = Conversions.ToDouble(strTemp);
                            }
                            else
                                dblMoney = 0;
                            NewLateBinding.LateIndexSet(arrTemp, new object[] { 4, dblMoney }, null);

                            // CopyArray works like ReDim Preserve: it grows arrDetail to the
                            // current node index plus one and keeps the earlier slots. Each
                            // collected row therefore lands at the same index as its node in the
                            // list.
                            arrDetail = Utils.CopyArray((Array)arrDetail, (Array)new object[i + 1]);
                            NewLateBinding.LateIndexSet(arrDetail, new object[] { i, arrTemp }, null);
                        }



                    }
                }
                NodeList = null;
                xml = null;
                TmpXml = null;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                // RaiseError and the generic message run only when strErr is still empty.
                // Otherwise the existing message is left for the caller.
                if (Operators.CompareString(strErr, "", false) == 0)
                {
                    strErr = "发生未知错误！";
                    string strSource = myUnhandledError;
                    string strMessage = "getXMLCard Sub";
                    UDRP_Helpers.RaiseError(ref strSource, ref strMessage);
                }
                NodeList = null;
                xml = null;
                TmpXml = null;
                ProjectData.ClearProjectError();
            }
            return functionReturnValue;
        }
        
        /// <summary>
        /// 获取的xml信息
        /// </summary>
        /// <param name="Row">行数据</param>
        /// <param name="strErr">错误信息</param>
        /// <param name="arrDetail">结算序列号信息</param>
        /// <returns></returns>
        private object getXMLSerialNO(ref MSXML2.IXMLDOMElement Row, ref string strErr, ref object arrDetail)
        {
            // Collects the NO attribute of every SNO element under the row into arrDetail, with
            // missing attributes stored as empty strings. With no SNO element it returns a
            // one-element array holding an empty string. AddAllSerialNO skips blank entries, so
            // such rows insert nothing.
            ProjectData.ClearProjectError();
            object functionReturnValue = null;

            int i;
            MSXML2.IXMLDOMElement xml = null;
            MSXML2.IXMLDOMNodeList NodeList = null;

            string TempDate = null;
            try
            {

                // getElementsByTagName searches all descendants, so SNO elements nested at any
                // depth under the row are collected.
                NodeList = Row.getElementsByTagName("SNO");
                xml = (MSXML2.IXMLDOMElement)NodeList.get_item(0);

                if (xml == null)
                {
                    arrDetail = new object[1];
                    NewLateBinding.LateIndexSet(arrDetail, new object[] { 0, "" }, null);
                }
                else
                {
                    if (NodeList.length == 0)
                    {
                        arrDetail = new object[1];
                        NewLateBinding.LateIndexSet(arrDetail, new object[] { 0, "" }, null);
                    }
                    else
                    {
                        arrDetail = new object[NodeList.length - 1 + 1];

                        for (i = 0; i <= NodeList.length - 1; i++)
                        {
                            xml = (MSXML2.IXMLDOMElement)NodeList.get_item(i);
                            TempDate = Conversions.ToString(Interaction.IIf(Information.IsDBNull(xml.getAttribute("NO")), "", xml.getAttribute("NO")));
                            NewLateBinding.LateIndexSet(arrDetail, new object[] { i, TempDate }, null);
                        }
                    }
                }

                NodeList = null;
                xml = null;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                // As in getXMLCard, RaiseError runs only when the caller has not already supplied
                // an error message.
                if (Operators.CompareString(strErr, "", false) == 0)
                {
                    strErr = "发生未知错误！";

                    string strSource = myUnhandledError;
                    string strMessage = "getXMLCard Sub";
                    UDRP_Helpers.RaiseError(ref strSource, ref strMessage);
                }
                NodeList = null;
                xml = null;


                ProjectData.ClearProjectError();
            }

            return functionReturnValue;
        }
        
        /// <summary>
        /// 删除结算明细表里关联的数据
        /// </summary>
        /// <param name="Conn"></param>
        /// <param name="AccountID"></param>
        /// <param name="ReceiptID"></param>
        /// <param name="DetailID"></param>
        /// <param name="strErr"></param>
        /// <returns></returns>
        private bool DeleteAllSettleDetail(ADODB.Connection Conn, string AccountID, string ReceiptID, string DetailID, ref string strErr)
        {
            // Deletes the settlement detail rows of a report, or only those of one line when
            // DetailID is non-blank. It returns true and votes complete on success, or false with
            // strErr set and an abort vote. Unlike the other delete helpers, it overwrites strErr
            // unconditionally on failure.
            ProjectData.ClearProjectError();

            bool functionReturnValue = false;
            ADODB.Command Cmd = null;

            try
            {
                string strSQL = null;
                object objAffected = null;
                object objParams = Type.Missing;

                if (Operators.CompareString(Strings.Trim(DetailID), "", false) != 0)
                {
                    strSQL = "DELETE FROM DailyReportSettleDetail WHERE  fchrAccountID=? AND fchrDailyReportID=? AND fchrDailyReportDetailId=?";
                }
                else
                {
                    strSQL = "DELETE FROM DailyReportSettleDetail WHERE  fchrAccountID=? AND fchrDailyReportID=?";
                }
                Cmd = new CommandClass();

                Cmd.let_ActiveConnection(Conn);
                Cmd.CommandType = CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                // Parameters are appended as AccountID, ReceiptID, then DetailID, following the ?
                // order of the chosen statement. DetailID is added only for the narrower
                // statement, which has a third placeholder.
                AddTextParameter(Cmd, AccountID);
                AddTextParameter(Cmd, ReceiptID);
                if (Operators.CompareString(Strings.Trim(DetailID), "", false) != 0)
                    AddTextParameter(Cmd, DetailID);
                Cmd.Execute(out objAffected, ref objParams, -1);
                Cmd = null;

                functionReturnValue = true;

                // ContextUtil votes are flags on the object's context, so a later SetAbort within
                // the same outer call replaces this complete vote.
                SetComplete();

                return functionReturnValue;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cmd = null;
                functionReturnValue = false;
                strErr = "内部错误：删除对应的结算记录失败！" + "\r\n详细信息：" + Information.Err().Description;

                SetAbort();
                ProjectData.ClearProjectError();
                return functionReturnValue;
            }


        }
        
        /// <summary>
        /// 删除明细表数据
        /// </summary>
        /// <param name="Conn"></param>
        /// <param name="AccountID"></param>
        /// <param name="ReceiptID"></param>
        /// <param name="strErr"></param>
        /// <returns></returns>
        private bool DeleteAllDetails(ADODB.Connection Conn, string AccountID, string ReceiptID, ref string strErr)
        {
            // Deletes every DailyReportDetail row of one report in the given account. It votes
            // complete on success, or aborts and returns false with strErr set.
            ProjectData.ClearProjectError();

            bool functionReturnValue = false;
            ADODB.Command Cmd = null;
            try
            {
                string strSQL = null;
                object objAffected = null;
                object objParams = Type.Missing;

                strSQL = "DELETE FROM dbo.DailyReportDetail  WHERE  fchrAccountID=? AND fchrDailyReportID=?";
                Cmd = new CommandClass();

                Cmd.let_ActiveConnection(Conn);
                Cmd.CommandType = CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                AddTextParameter(Cmd, AccountID);
                AddTextParameter(Cmd, ReceiptID);
                Cmd.Execute(out objAffected, ref objParams, -1);
                Cmd = null;

                functionReturnValue = true;
                SetComplete();
                return functionReturnValue;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                SetAbort();
                // Keeps any message already in strErr and adds the database error detail only when
                // it is empty.
                if (Operators.CompareString(strErr, "", false) == 0)
                    strErr = "删除明细记录失败！" + "\r\n详细信息：" + Information.Err().Description;
                functionReturnValue = false;
                ProjectData.ClearProjectError();
                return functionReturnValue;
            }


        }
        
        /// <summary>
        /// 删除主表数据
        /// </summary>
        /// <param name="Conn">连接</param>
        /// <param name="AccountID">帐套ID</param>
        /// <param name="ReceiptID">营业日报单ID</param>
        /// <param name="strErr">错误</param>
        /// <returns></returns>
        private bool DeleteMainRecord(ADODB.Connection Conn, string AccountID, string ReceiptID, ref string strErr)
        {
            // Deletes the DailyReport head row, matched by the same account and report IDs that
            // the child-table delete helpers use.
            ProjectData.ClearProjectError();

            bool functionReturnValue = false;
            ADODB.Command Cmd = null;

            try
            {
                string strSQL = null;
                object objAffected = null;
                object objParams = Type.Missing;

                strSQL = "DELETE FROM dbo.DailyReport WHERE  fchrAccountID=? AND fchrDailyReportID=?";
                Cmd = new CommandClass();

                Cmd.let_ActiveConnection(Conn);
                Cmd.CommandType = CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                AddTextParameter(Cmd, AccountID);
                AddTextParameter(Cmd, ReceiptID);
                Cmd.Execute(out objAffected, ref objParams, -1);
                Cmd = null;

                functionReturnValue = true;
                SetComplete();
                return functionReturnValue;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                SetAbort();
                if (Operators.CompareString(strErr, "", false) == 0)
                    strErr = "删除记录失败！" + "\r\n详细信息：" + Information.Err().Description;
                functionReturnValue = false;
		        ProjectData.ClearProjectError();
		        return functionReturnValue;
            }
        
        }
        
        /// <summary>
        /// 删除和单据相关的序列号信息
        /// </summary>
        /// <param name="Conn"></param>
        /// <param name="AccountID"></param>
        /// <param name="ReceiptID"></param>
        /// <param name="DetailID"></param>
        /// <param name="ItemID"></param>
        /// <param name="strErr"></param>
        /// <returns></returns>
        private bool DeleteAllSerialNO(ADODB.Connection Conn, string AccountID, string ReceiptID, string DetailID, string ItemID, ref string strErr)
        {
            // Deletes serial numbers from dbo.SerialNO, which keys them by receipt, receipt line
            // and item. The result and transaction vote follow the same pattern as the other
            // delete helpers.
            ProjectData.ClearProjectError();
            bool functionReturnValue = false;
            ADODB.Command Cmd = null;
            
            try
            {
                string strSQL = null;
                object objAffected = null;
                object objParams = Type.Missing;

                // A blank DetailID widens the delete to every serial number of the report,
                // whatever ItemID holds.
                if (Operators.CompareString(Strings.Trim(DetailID), "", false) != 0)
                {
                    strSQL = "DELETE FROM dbo.SerialNO   WHERE  fchrReceiptID=? AND fchrReceiptDetailID=? AND fchrItemID=?";
                }
                else
                {
                    strSQL = "DELETE FROM dbo.SerialNO   WHERE  fchrReceiptID=?";
                }
                Cmd = new CommandClass();

                Cmd.let_ActiveConnection(Conn);
                Cmd.CommandType = CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                // Parameters are appended as ReceiptID, then DetailID and ItemID, matching the
                // placeholder order. The last two are added only for the three-placeholder
                // statement.
                AddTextParameter(Cmd, ReceiptID);
                if (Operators.CompareString(Strings.Trim(DetailID), "", false) != 0)
                {
                    AddTextParameter(Cmd, DetailID);
                    AddTextParameter(Cmd, ItemID);
                }
                Cmd.Execute(out objAffected, ref objParams, -1);
                Cmd = null;

                functionReturnValue = true;

                SetComplete();

                return functionReturnValue;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                SetAbort();
                if (Operators.CompareString(strErr, "", false) == 0)
                    strErr = "删除序列号发生未知错误！" + "\r\n详细信息：" + Information.Err().Description;

                functionReturnValue = false;
                ProjectData.ClearProjectError();
                return functionReturnValue;
            }

        
        }
        
        /// <summary>
        /// 添加对应的序列号信息
        /// </summary>
        /// <param name="Conn"></param>
        /// <param name="ReceiptID"></param>
        /// <param name="DetailID"></param>
        /// <param name="ItemID"></param>
        /// <param name="strErr"></param>
        /// <param name="arrDetail"></param>
        /// <returns></returns>
        private bool AddAllSerialNO(ADODB.Connection Conn, string ReceiptID, string DetailID, string ItemID, ref string strErr, object arrDetail)
        {
            // Inserts one dbo.SerialNO row per non-blank entry of arrDetail, in the shape
            // getXMLSerialNO builds, all in one batched command. An empty or all-blank array
            // builds no SQL yet still returns true with a complete vote.
            ProjectData.ClearProjectError();

            bool functionReturnValue = false;
            
            try
            {

                ADODB.Command Cmd = null;
                int i;

                ADODB.Recordset rs;
                object objAffected = null;
                object objParams = Type.Missing;
                string strGuid = null;
                string strSQL = "";
                string strTemp = null;
                // UBound of dimension 1 walks a one-dimensional array from index 0 to its last
                // index. arrDetail must therefore be an array, or the cast throws into the catch
                // block.
                for (i = 0; i <= Information.UBound((Array)arrDetail, 1); i++)
                {
                    strTemp = Strings.Trim(Conversions.ToString(NewLateBinding.LateIndexGet(arrDetail, new object[] { i }, null)));
                    if (Operators.CompareString(strTemp, "", false) != 0)
                    {
                        // Each serial number gets its own key from a SELECT NEWID() round trip.
                        // Entries are thus looked up one by one before the single insert batch
                        // runs.
                        rs = Conn.Execute("SELECT NEWID()", out objAffected, -1);
                        strGuid = Conversions.ToString(rs.Fields[0].Value);
                        // Values are inlined as quoted literals, with QuoteText doubling any
                        // embedded single quote. The INSERT statements are appended back to back
                        // into one batch.
                        strSQL = strSQL + "INSERT INTO dbo.SerialNO (fchrSerialNOID,fchrSerialNO, fchrItemID, fchrReceiptID, fchrReceiptDetailID) VALUES('" + strGuid + "','" + QuoteText(strTemp) + "','" + QuoteText(ItemID) + "','" + QuoteText(ReceiptID) + "','" + QuoteText(DetailID) + "')";
                    }
                }


                if (Operators.CompareString(strSQL, "", false) != 0)
                {
                    Cmd = new CommandClass();
                    Cmd.let_ActiveConnection(Conn);
                    Cmd.CommandType = CommandTypeEnum.adCmdText;
                    Cmd.CommandText = strSQL;
                    Cmd.Execute(out objAffected, ref objParams, -1);
                    Cmd = null;
                }
                functionReturnValue = true;

                SetComplete();
                return functionReturnValue;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                SetAbort();
                if (Operators.CompareString(strErr, "", false) == 0)
                    strErr = "增加数据发生未知错误！" + "\r\n详细信息：" + Information.Err().Description;

                functionReturnValue = false;

                ProjectData.ClearProjectError();
                return functionReturnValue;
            }

                 
        }
        
        /// <summary>
        /// 往结算信息明细表插入数据
        /// </summary>
        /// <param name="Conn"></param>
        /// <param name="AccountID"></param>
        /// <param name="ReceiptID"></param>
        /// <param name="DetailID"></param>
        /// <param name="strErr"></param>
        /// <param name="arrDetail"></param>
        /// <returns></returns>
        private bool AddAllSettleDetail(ADODB.Connection Conn, string AccountID, string ReceiptID, string DetailID, ref string strErr, object arrDetail)
        {
            // Inserts DailyReportSettleDetail rows for one report line from arrDetail, in the
            // shape getXMLCard builds. Each element is a five-element array, and rows whose settle
            // ID (element 0) is blank are skipped.
            ProjectData.ClearProjectError();
            bool functionReturnValue = false;
            object arrRow = null;
            ADODB.Command Cmd;
            int i;
            string strSQL;

            try
            {
                object objAffected = null;
                object objParams = Type.Missing;
                strSQL = "";
                for (i = 0; i <= Information.UBound((Array)arrDetail, 1); i++)
                {
                    arrRow = NewLateBinding.LateIndexGet(arrDetail, new object[] { i }, null);
                    if (Operators.CompareString(Strings.Trim(Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 0 }, null))), "", false) != 0) //结算方式
                    {
                        // Elements 0 to 3 are rewritten in place as SQL literals. The settle ID is
                        // always quoted, and a blank bank, account number or note number becomes
                        // Null. After this call the caller's row arrays therefore hold SQL text
                        // rather than raw values.
                        NewLateBinding.LateIndexSet(arrRow, new object[] { 0, "'" + QuoteText(Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 0 }, null))) + "'" }, null);
                        if (Operators.CompareString(Strings.Trim(Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 1 }, null))), "", false) == 0)
                            NewLateBinding.LateIndexSet(arrRow, new object[] { 1, "Null" }, null);
                        else
                            NewLateBinding.LateIndexSet(arrRow, new object[] { 1, "'" + QuoteText(Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 1 }, null))) + "'" }, null);
                        if (Operators.CompareString(Strings.Trim(Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 2 }, null))), "", false) == 0)
                            NewLateBinding.LateIndexSet(arrRow, new object[] { 2, "Null" }, null);
                        else
                            NewLateBinding.LateIndexSet(arrRow, new object[] { 2, "'" + QuoteText(Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 2 }, null))) + "'" }, null);
                        if (Operators.CompareString(Strings.Trim(Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 3 }, null))), "", false) == 0)
                            NewLateBinding.LateIndexSet(arrRow, new object[] { 3, "Null" }, null);
                        else
                            NewLateBinding.LateIndexSet(arrRow, new object[] { 3, "'" + QuoteText(Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 3 }, null))) + "'" }, null);

                        // Each row uses INSERT ... SELECT, with newid() on the server generating
                        // fchrdetailID. Money (element 4) goes in unquoted through
                        // Conversions.ToString. Example: settle ID S1, a blank bank and money 10.5
                        // give select 'acct','report','line',newid(),'S1',Null,...,10.5.
                        strSQL = strSQL + "INSERT INTO DailyReportSettleDetail(fchrAccountID,fchrDailyReportID,fchrDailyReportDetailId,fchrdetailID,fchrSettleID,fchrBank,fchrAccountNo,fchrNoteNo,flotMoney) \r\n";
                        strSQL = strSQL + " select '" + QuoteText(AccountID) + "','" + QuoteText(ReceiptID) + "','" + QuoteText(DetailID) + "',newid()," + Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 0 }, null)) + "," + Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 1 }, null)) + "," + Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 2 }, null)) + "," + Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 3 }, null)) + "," + Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 4 }, null)) + "\r\n";
                    }
                }


                // The command object is created even when no row qualifies but is executed only
                // for non-empty SQL. The method returns true in both cases.
                Cmd = new CommandClass();
                if (Operators.CompareString(Strings.Trim(strSQL), "", false) != 0)
                {

                    Cmd.let_ActiveConnection(Conn);
                    Cmd.CommandType = CommandTypeEnum.adCmdText;
                    Cmd.CommandText = strSQL;

                    Cmd.Execute(out objAffected, ref objParams, -1);
                }
                Cmd = null;

                functionReturnValue = true;
                SetComplete();
                return functionReturnValue;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                SetAbort();
                Cmd = null;
                // The message also appends element 4 of the row read last, which is the amount of
                // the row being built when the failure happened.
                if (Operators.CompareString(strErr, "", false) == 0)
                    strErr = "增加数据发生未知错误！" + "\r\n详细信息：" + Information.Err().Description + Conversions.ToString(NewLateBinding.LateIndexGet(arrRow, new object[] { 4 }, null));
                functionReturnValue = false;
                ProjectData.ClearProjectError();
                return functionReturnValue;
            }
            
        }
        
        /// <summary>
        /// 获取按传入的营业日报单的相关的信息
        /// </summary>
        /// <param name="Conn">连接</param>
        /// <param name="AccountID">账套ID</param>
        /// <param name="ReceiptID">营业日报单ID</param>
        /// <param name="strErr">错误信息</param>
        /// <returns></returns>
        private ADODB.Recordset GetAllSettleDataByReceiptID(ADODB.Connection Conn, string AccountID, string ReceiptID, ref string strErr)
        {
            // Returns the open recordset of all settlement rows of one report, joined to
            // DailyReportDetail for each line's ftinOrder and sorted by it ascending. TransRsToXML
            // depends on that order to group rows. On failure the method returns null with strErr
            // set.
            ProjectData.ClearProjectError();

            ADODB.Recordset  functionReturnValue = null;
            
            try
            {
                string strSQL = null;
                object objAffected = null;
                object objParams = Type.Missing;
                // The inner join keeps only settlement rows whose fchrDailyReportDetailId also
                // exists in DailyReportDetail.
                strSQL = "select DRSD.fchrDailyReportDetailId,DRSD.fchrdetailID,DRSD.fchrSettleID,DRSD.fchrBank,DRSD.fchrAccountNo,DRSD.fchrNoteNo,DRSD.flotMoney,DRD.ftinOrder FROM DailyReportSettleDetail DRSD WITH(NOLOCK) inner join  DailyReportDetail DRD WITH(NOLOCK) on DRD.fchrDailyReportDetailId=DRSD.fchrDailyReportDetailId WHERE DRSD.fchrAccountID=? AND DRSD.fchrDailyReportID=? ORDER BY DRD.ftinOrder ASC";


                ADODB.Recordset rs = null;
                ADODB.Command Cmd = new CommandClass();
                Cmd.let_ActiveConnection(Conn);
                Cmd.CommandType = CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                AddTextParameter(Cmd, AccountID);
                AddTextParameter(Cmd, ReceiptID);
                rs = Cmd.Execute(out objAffected, ref objParams, -1);

                functionReturnValue = rs;
                return functionReturnValue;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                functionReturnValue = null;
		        strErr = "内部错误：获取结算列表失败！"+"\r\n详细信息："+Information.Err().Description;
                ProjectData.ClearProjectError();
                return functionReturnValue;
            }



        }
        
        /// <summary>
        /// 将记录集转换成XML格式集
        /// </summary>
        /// <param name="rsXML">传入的记录集集合</param>
        /// <param name="strErr">错误信息</param>
        /// <returns>改变后的标准XML集</returns>
        private string TransRsToXML(ref ADODB.Recordset rsXML, ref string strErr)
        {

            // Converts the settlement recordset into a Data element containing one fchrBalanceInfo
            // element per run of equal ftinOrder and one Row per change of fchrdetailID inside it.
            // Each Row holds the order, settle ID, bank, account number, note number and money,
            // each as a Value attribute. The method returns the XML text, or on failure whatever
            // was appended so far with strErr set.
            MSXML2.DOMDocument objXML = default(MSXML2.DOMDocument);
			ProjectData.ClearProjectError();

			double dblMoney;
			Int16 TransCount;
			int i;
			int j;
			string strDailyReportDetailId;
			string strDdetailID;
			string strTemp;
			
            MSXML2.DOMDocument objGroup = default(MSXML2.DOMDocument);
			MSXML2.DOMDocument objRow = default(MSXML2.DOMDocument);
			MSXML2.DOMDocument objField = default(MSXML2.DOMDocument);
			
            try
            {
                // These are scratch documents: objGroup and objRow hold the group and row being
                // built, and objField is reloaded for each field. Each finished documentElement is
                // appended to its parent before its scratch document is reloaded.
                objXML = new MSXML2.DOMDocumentClass();
			    objRow = new MSXML2.DOMDocumentClass();
			    objField=new MSXML2.DOMDocumentClass();
			    objGroup=new MSXML2.DOMDocumentClass();
			    objXML.loadXML("<Data></Data>");

                // BOF and EOF both being true means the recordset has no rows, so the empty Data
                // document is returned.
                if (rsXML.BOF & rsXML.EOF)
                {
                    strTemp = objXML.xml;
                }
                else
                {
                    TransCount = 0;
                    rsXML.MoveFirst();
				
				    // The first record seeds the current detail ID and order and opens the first
				    // group. That group's Value attribute is the first record's line ID.
				    strDdetailID=Strings.Trim(Conversions.ToString(rsXML.Fields["fchrdetailID"].Value));
				    strDailyReportDetailId=Strings.Trim(Conversions.ToString(rsXML.Fields["fchrDailyReportDetailId"].Value));
				    i=Conversions.ToInteger(rsXML.Fields["ftinOrder"].Value);
				
				    objGroup.loadXML("<fchrBalanceInfo />");
				    objGroup.documentElement.setAttribute("Value" , strDailyReportDetailId);
				
				    objRow.loadXML("<Row />");

                    while (!rsXML.EOF)
                    {
                        strTemp = Strings.Trim((Conversions.ToString(rsXML.Fields["fchrdetailID"].Value)));
					    strDailyReportDetailId=Strings.Trim(Conversions.ToString(rsXML.Fields["fchrDailyReportDetailId"].Value));
					    j=Conversions.ToInteger(rsXML.Fields["ftinOrder"].Value);

                        // Trace for records (order 1, d1), (order 1, d2), (order 2, d3). At d2 the
                        // row for d1 is closed inside the same group. At d3 the order changes, so
                        // the d2 row and its group go into Data, and a new group starts with d3's
                        // line ID.
                        if (j != i)
                        {
						    //添加上一组节点
						    objGroup.documentElement.appendChild(objRow.documentElement);
						    objXML.documentElement.appendChild(objGroup.documentElement);
						
						    i=j;
						    strDdetailID=strTemp;


						    objGroup.loadXML("<fchrBalanceInfo />");
						    objGroup.documentElement.setAttribute("Value" , strDailyReportDetailId);
						
						    objRow.loadXML("<Row />");
                        }
                        else if (Operators.CompareString(strTemp, strDdetailID, false) != 0)
                        {
						    //添加上一行节点
						    objGroup.documentElement.appendChild(objRow.documentElement);
						    strDdetailID=strTemp;
						    i=j;
						    objRow.loadXML("<Row />");
                        }



					    // The order value is written as raw text, while the other text fields are
					    // trimmed. A null field becomes an empty Value attribute.
					    if (Information.IsDBNull(rsXML.Fields["ftinOrder"].Value))
						    strTemp = "";
					    else
						    strTemp = Conversions.ToString(rsXML.Fields["ftinOrder"].Value);
					    objField.loadXML("<ftinOrder />");
					    objField.documentElement.setAttribute("Value" , strTemp);
					    objRow.documentElement.appendChild(objField.documentElement);


					    if (Information.IsDBNull(rsXML.Fields["fchrSettleID"].Value))
						    strTemp = "";
					    else
						    strTemp = Strings.Trim(Conversions.ToString(rsXML.Fields["fchrSettleID"].Value));
					    objField.loadXML("<fchrSettleID />");
					    objField.documentElement.setAttribute("Value" , strTemp);
					    objRow.documentElement.appendChild(objField.documentElement);
					
					
					    if (Information.IsDBNull(rsXML.Fields["fchrBank"].Value))
						    strTemp = "";
					    else
						    strTemp = Strings.Trim(Conversions.ToString(rsXML.Fields["fchrBank"].Value));
					    objField.loadXML("<fchrBank />");
					    objField.documentElement.setAttribute("Value" , strTemp);
					    objRow.documentElement.appendChild(objField.documentElement);
					
					    if (Information.IsDBNull(rsXML.Fields["fchrAccountNo"].Value))
						    strTemp = "";
					    else
						    strTemp = Strings.Trim(Conversions.ToString(rsXML.Fields["fchrAccountNo"].Value));
					    objField.loadXML("<fchrAccountNo />");
					    objField.documentElement.setAttribute("Value" , strTemp);
					    objRow.documentElement.appendChild(objField.documentElement);
					
					    if (Information.IsDBNull(rsXML.Fields["fchrNoteNo"].Value))
						    strTemp = "";
					    else
						    strTemp = Strings.Trim(Conversions.ToString(rsXML.Fields["fchrNoteNo"].Value));
					    objField.loadXML("<fchrNoteNo />");
					    objField.documentElement.setAttribute("Value" , strTemp);
					    objRow.documentElement.appendChild(objField.documentElement);
					
					    // Money is formatted to two decimals as text, so 10.5 becomes "10.50".
					    // Digit grouping follows the regional default.
					    if (Information.IsDBNull(rsXML.Fields["flotMoney"].Value))
						    strTemp = "";
					    else
					    {
						    strTemp = Strings.Trim(Conversions.ToString(rsXML.Fields["flotMoney"].Value));
						    if (Operators.CompareString(Strings.Trim(strTemp), "", false) != 0)
						    {
							    dblMoney = Conversions.ToDouble(strTemp);
							    strTemp = Strings.FormatNumber(dblMoney, 2, TriState.True, TriState.UseDefault, TriState.UseDefault);
						    }
					    }
					    objField.loadXML("<flotMoney />");
					    objField.documentElement.setAttribute("Value" , strTemp);
					    objRow.documentElement.appendChild(objField.documentElement); 
                        //下一笔记录
                        rsXML.MoveNext();
                        TransCount = (Int16)(TransCount + 1);
                    }

				    // Appends the row and group that are still open when the loop ends. Without
				    // these two calls the last group would never reach Data.
				    objGroup.documentElement.appendChild(objRow.documentElement);
				    objXML.documentElement.appendChild(objGroup.documentElement);
				
				    strTemp = objXML.xml;
				    objGroup=null;
				    objRow=null;
				    objField=null;
                }

            }
            catch (Exception e)
            {
                ProjectData.SetProjectError(e);
                strErr = "内部错误：将记录集转换到XML出错！"+"\r\n详细信息："+Information.Err().Description;
				strTemp = objXML.xml;
				objGroup=null;
				objRow=null;
				objField=null;
				ProjectData.ClearProjectError();
            }
            return strTemp;
        }

        /// <summary>
        /// Appends an input adVarWChar parameter named p0, p1 and so on by position. Every ADODB
        /// helper relies on the append order matching its ? placeholders. Null becomes an empty
        /// string, and the declared size is kept at least 1 so that an empty value still has a
        /// positive length.
        /// </summary>
        private static void AddTextParameter(ADODB.Command Cmd, string strValue)
        {
            string strText = strValue ?? "";
            Cmd.Parameters.Append(Cmd.CreateParameter("p" + Cmd.Parameters.Count, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(strText.Length, 1), strText));
        }

        /// <summary>
        /// Doubles single quotes for use inside a T-SQL string literal, so a'b becomes a''b; null
        /// becomes an empty string. The caller adds the surrounding quotes.
        /// </summary>
        private static string QuoteText(string strValue)
        {
            return (strValue ?? "").Replace("'", "''");
        }

        //
        // 总结:
        //     Activate the object.
        protected override void Activate()
        {
            // No activation work is needed because the class keeps no instance state between
            // calls.
            return;
        }


        //
        // 总结:
        //     Indicate whether the object can be pooled.
        //
        // 返回结果:
        //     True if the object can be pooled; otherwise, False.
        protected override  bool CanBePooled()
        {
            // Returns the default bool, false, so COM+ does not keep instances in an object pool.
            bool functionReturnValue = default(bool);
            return functionReturnValue;
        }
        //
        // 总结:
        //     Deactivate the object.
        protected override void Deactivate()
        {
            // Nothing is held between calls, so deactivation has nothing to release.
            return;
        }

        /// <summary>
        /// Votes to abort only when the object runs inside a COM+ transaction, so calls made
        /// outside one do nothing instead of reaching ContextUtil.
        /// </summary>
        private void SetAbort()
        {
            if (System.EnterpriseServices.ContextUtil.IsInTransaction)
                System.EnterpriseServices.ContextUtil.SetAbort();
        }

        //
        // 总结:
        //     Set the done bit of the serviced component to true and the consistent bit of
        //     the serviced component to true.
        private void SetComplete()
        {
            // Marks the object done and consistent only inside a transaction; without one this
            // does nothing. A later SetAbort in the same call still overrides it.
            if (System.EnterpriseServices.ContextUtil.IsInTransaction)
                System.EnterpriseServices.ContextUtil.SetComplete();
        }
        #endregion

    }
}
