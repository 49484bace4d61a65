/*
 * Marks a batch of receipts as failed through a COM-exposed serviced component. SetFailedReceipt
 * asks a late-bound login object for a connection string and opens one SQL connection. It then
 * walks each /Data/Row element of the input XML, rebuilds it as a one-row detail fragment and
 * passes it to ClsReceipt.SetFaileReceiptDetail. Receipt numbers are sorted into failure and
 * success lists, which are joined into a prompt returned in OutXML. On an exception the connection
 * is closed and false is returned.
 */
using System;
using System.Runtime.InteropServices;
using System.EnterpriseServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

using System.Data.SqlClient;
using UFIDA.U8.DRP.Lib.Base;
using UFIDA.U8.DRP.Lib.Base.Common;
using UFIDA.U8.DRP.Lib.Base.Common.UData;
using MSXML2;
namespace U860RM_Public.U860RM_Public
{
	[Transaction(TransactionOption.Disabled), ClassInterface(ClassInterfaceType.None),Guid("77E2D65A-9670-486D-916D-1635BBBC30C9"), ComClass("77E2D65A-9670-486D-916D-1635BBBC30C9", "D51D9B59-DDA4-414E-8D30-F3A6609ED976", "77E2D65A-9670-486D-916D-1635BBBC30C9")]
	[ProgId("U860RM_Public.ClsStoreDB")]
    public partial class ClsStoreDB : ServicedComponent, ClsStoreDB._ClsStoreDB
		{
		public const string ClassId = "77E2D65A-9670-486D-916D-1635BBBC30C9";
		public const string InterfaceId = "D51D9B59-DDA4-414E-8D30-F3A6609ED976";
		public const string EventsId = "77E2D65A-9670-486D-916D-1635BBBC30C9";
		private const string ErrUnknown = "未知错误";
		/// <summary>
		/// Passed to UDRP_Helpers.RaiseError as the error source name when SetFailedReceipt fails.
		/// </summary>
		private const string myUnhandledError = "U860RM_Public.ClsStoreDB";

		public ClsStoreDB()
		{
		}

		/// <summary>
		/// Returns boxed true or false; the DBNull initial value is overwritten on both the success
		/// and exception paths.
		/// </summary>
		public object SetFailedReceipt(string UserInfo, object strInxml, ref object OutXML, ref object ErrDesc)
		{
			object result = System.DBNull.Value;
			SqlConnection objSQLConn = default(SqlConnection);
			string inXMLDetail = null;
			string strPromptInfoTrue = "", strReceiptIDList = "";
			ClsReceipt objReceipt = null;
			MSXML2.DOMDocument objDoc = null;
			IXMLDOMNodeList objNodeList = null;
			object objLoginInfo = null;
			try
			{
				objReceipt = new ClsReceipt();
				objDoc = new MSXML2.DOMDocument();
				objSQLConn = new SqlConnection();

				objLoginInfo = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
				object[] loginArgs = new object[] {
					UserInfo, "" , "" , ErrDesc 
				};
				// Only UserInfo (index 0) and ErrDesc (index 3) are copied back from the
				// late-bound call's by-reference arguments.
				bool[] loginCopyBack = new bool[] { true, false, false, true };
				object connectionValue = NewLateBinding.LateGet(objLoginInfo, null, "getConn_NET", loginArgs, null, null, loginCopyBack);
				if (loginCopyBack[0])
				{
					UserInfo = Conversions.ToString(loginArgs[0]);
				}
				if (loginCopyBack[3])
				{
					ErrDesc = loginArgs[3];
				}
				string connectionString = Conversions.ToString(connectionValue);

				// One connection is opened here and shared by every row's detail call, then closed
				// on both exit paths.
				objSQLConn = UDataProvider.GetConnection(connectionString);
				UDataProvider.OpenConnection(ref objSQLConn);

				objDoc.loadXML(Convert.ToString(strInxml));

				objNodeList = objDoc.selectNodes("/Data/Row");

				// With no Row elements the loop is skipped and ErrDesc ends up as the success
				// heading with an empty list.
				for (int i = 0; i <= (objNodeList.length - 1); i++)
				{
					MSXML2.IXMLDOMElement objElement = (MSXML2.IXMLDOMElement)objNodeList.get_item(i);


                    string strReceiptID = Conversions.ToString(objElement.getAttribute("ReceiptID"));
                    string strReceiptTypeNO = Conversions.ToString(objElement.getAttribute("ReceiptTypeNO"));
                    string strReceiptNO = Conversions.ToString(objElement.getAttribute("ReceiptNO"));
                    string strFchrStoreDefineID = Conversions.ToString(objElement.getAttribute("StoreDefineID"));
                    string strFchrAccountID = Conversions.ToString(objElement.getAttribute("OrgID"));
                    string sStrdataitemID = Conversions.ToString(objElement.getAttribute("DataItemID"));
					
					
					// Row attributes are renamed for the detail call: StoreDefineID becomes
					// fchrStoreDefineID, OrgID becomes fchrAccountID and DataItemID becomes
					// fchrDataItemID.
					inXMLDetail = "<Data ReceiptID='" + strReceiptID
									 + "' ReceiptTypeNO='" + strReceiptTypeNO
									 + "' ReceiptNO ='" + strReceiptNO
									 + "' fchrStoreDefineID='" + strFchrStoreDefineID
									 + "' fchrAccountID ='" + strFchrAccountID
									 + "' fchrDataItemID ='" + sStrdataitemID + "'></Data>";
					
					ClsReceipt Receipt_TempVar = objReceipt;
					SqlConnection connection_TempVar = objSQLConn;
					string inXMLDetail_TempVar = inXMLDetail;
					// The detail method reports a row's error through this string; any text left
					// in it marks the row as failed.
					string ErrDesc_TempVar = Conversions.ToString(ErrDesc);
					Receipt_TempVar.SetFaileReceiptDetail(connection_TempVar,inXMLDetail_TempVar, ref ErrDesc_TempVar);
					ErrDesc = ErrDesc_TempVar;
					// For example, receipt R1 failing with message x appends "    R1：x" plus a
					// line break to the failure list.
					if (ErrDesc_TempVar != "" && ErrDesc_TempVar != null)
					{
						strPromptInfoTrue = strPromptInfoTrue + "    " + strReceiptNO + "：" + ErrDesc + "\r\n";
					}
					else
					{
						strReceiptIDList = strReceiptIDList + "    " + strReceiptNO + "\r\n";
					}
					// Cleared so one row's error is not carried into the next row's check.
					ErrDesc = "";
				}

				// Three outcomes: failures with some successes list both groups, failures alone
				// list only failures, and no failures list only successes.
				if (strPromptInfoTrue != "")
				{
					if (strReceiptIDList != "")
					{
					    ErrDesc = "  退回失败的单据：\r\n" + strPromptInfoTrue + "退回成功单据：\r\n" + strReceiptIDList;
					}
					else
					{
						ErrDesc = "  退回失败的单据：\r\n" + strPromptInfoTrue;
					}
				}
				else
				{
					ErrDesc = "  退回成功的单据：\r\n" + strReceiptIDList;
				}
				OutXML = "<Data PromptInfo ='" + ErrDesc + "'></Data>";

				// Cleared after being copied into OutXML, so a successful call leaves ErrDesc
				// empty.
				ErrDesc = "";
				UDataProvider.CloseConnection(ref objSQLConn);
				objSQLConn = null;
				objDoc = null;
				objNodeList = null;
				objReceipt = null;
				objLoginInfo = null;

				result = true;
				return result;
			}
			catch (Exception exc)
			{
				UDataProvider.CloseConnection(ref objSQLConn);
				objSQLConn = null;
				objDoc = null;
				objNodeList = null;
				objReceipt = null;
				objLoginInfo = null;

				// An earlier message from the login or detail call is kept; otherwise the
				// exception text is used.
				if (Convert.ToString(ErrDesc) == "")
				{
					ErrDesc =  exc.Message;
				}

				string myUnhandledError_Renamed = myUnhandledError;
				string tempRefParam2 = "SetFailedReceipt Function";
				UDRP_Helpers.RaiseError(ref myUnhandledError_Renamed, ref tempRefParam2);
				result = false;
				return result;
			}
		}

		/// <summary>
		/// Dispatch interface that COM callers bind to, with each method at a fixed DispId.
		/// </summary>
		[Guid("D51D9B59-DDA4-414E-8D30-F3A6609ED976")]
		[ComVisible(true)]
		public interface _ClsStoreDB
		{
			[DispId(1)]
			bool CreateDB(string UserInfo, string InXmlData, ref object OutXmlData, ref object ErrDesc);
			[DispId(2)]
			object SetFailedReceipt(string UserInfo, object strInxml, ref object OutXML, ref object ErrDesc);
		}

    }
}
