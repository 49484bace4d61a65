/*
 * Two COM+ serviced components that require a transaction. ClsPriceAdjust here declares only its
 * lifecycle hooks and the dispatch interface COM clients call. ClsPrintType implements deleting
 * print types: it loads the request XML, resolves a connection string from UserInfo, refuses the
 * delete while Item or PrintTypeDetail rows still reference the IDs, and otherwise deletes detail
 * rows and then PrintType rows before voting to commit. QuoteIdList turns the caller's
 * comma-separated ID text into quoted SQL literals for the IN clauses.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.EnterpriseServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;
using System.Text;

namespace U860RM_Public.U860RM_Public
{
    [ProgId("U860RM_Public.ClsPriceAdjust")]
    [Guid("9AEA06DF-9771-44BF-A6EE-85FE94EB1968")]
    [ClassInterface(ClassInterfaceType.None)]
    [Microsoft.VisualBasic.ComClass("9AEA06DF-9771-44BF-A6EE-85FE94EB1968", "271DD352-9AC5-4E6C-AAEE-D1FC1CF38B7F", "9AEA06DF-9771-44BF-A6EE-85FE94EB1968")]
    [Transaction(TransactionOption.Required)]
    public partial class ClsPriceAdjust : System.EnterpriseServices.ServicedComponent, ClsPriceAdjust._ClsPriceAdjust
    {
        #region 构造函数和析构函数处理

        public ClsPriceAdjust()
        {
        }

        protected override void Activate()
        {
        }

        protected override bool CanBePooled()
        {
            // Returning false keeps COM+ from pooling instances, so each activation gets a fresh
            // object.
            return false;
        }

        protected override void Deactivate()
        {
        }

        void SetAbort()
        {
            // Votes only when the object runs inside a transaction; outside one the call does
            // nothing.
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetAbort();
            }
        }

        void SetComplete()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetComplete();
            }
        }

        #endregion

        #region 自定义接口函数定义

        #region 自定义变量定义  

        public const string ClassId = "9AEA06DF-9771-44BF-A6EE-85FE94EB1968";
        public const string InterfaceId = "271DD352-9AC5-4E6C-AAEE-D1FC1CF38B7F";
        public const string EventsId = "9AEA06DF-9771-44BF-A6EE-85FE94EB1968";
        private const string ErrUnknown = "未知错误";

        #endregion
        #region Interface Definition

        [ComVisible(true)]
        [Guid("271DD352-9AC5-4E6C-AAEE-D1FC1CF38B7F")]
        public interface _ClsPriceAdjust
        {
            /// <summary>
            /// Fixed DispIds keep late-bound COM callers dispatching to the same member numbers.
            /// </summary>
            [DispId(1)]
            object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);
            [DispId(2)]
            object AutoEffectFPA(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
            [DispId(3)]
            object AuditAndEffect(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
        }

        #endregion
        #endregion

        #region 自定义函数和过程定义

        private const string myUnhandledError = "U860RM_Public.ClsPriceAdjust";

        #endregion
    }

    [ProgId("U860RM_Public.ClsPrintType")]
    [Guid("FC089E11-FDC6-4c8b-9A06-5F0726BD0343")]
    [ClassInterface(ClassInterfaceType.None)]
    [Microsoft.VisualBasic.ComClass("FC089E11-FDC6-4c8b-9A06-5F0726BD0343", "B1248F3B-8266-4e0e-A3D6-4DB229C4650F", "FC089E11-FDC6-4c8b-9A06-5F0726BD0343")]
    [Transaction(TransactionOption.Required)]
    public partial class ClsPrintType : System.EnterpriseServices.ServicedComponent, ClsPrintType._ClsPrintType
    {
        #region 构造函数和析构函数处理
        public ClsPrintType() : base()
        {
        }
        protected override void Activate()
        {
        }
        protected override bool CanBePooled()
        {
            return false;
        }
        protected override void Deactivate()
        {
        }
        void SetAbort()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetAbort();
            }
        }
        void SetComplete()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetComplete();
            }
        }
        #endregion
        #region 自定义接口函数定义

        #region 自定义变量定义
        public const string ClassId = "FC089E11-FDC6-4c8b-9A06-5F0726BD0343";
        public const string InterfaceId = "B1248F3B-8266-4e0e-A3D6-4DB229C4650F";
        public const string EventsId = "FC089E11-FDC6-4c8b-9A06-5F0726BD0343";
        private const string ErrUnknown = "未知错误";
        #endregion

        #region Interface Definition
        [ComVisible(true)]
        [Guid("B1248F3B-8266-4e0e-A3D6-4DB229C4650F")]
        public interface _ClsPrintType
        {
            [DispId(1)]
            object SavePrintType(string UserInfo, object InXML, ref object OutXml, ref object ErrDesc);
            [DispId(2)]
            object DeletePrintType(string UserInfo, object InXML, ref object OutXml, ref object ErrDesc);
        }
        #endregion

        #region Implement Interface Function
        public object DeletePrintType(string UserInfo, object InXML, ref object OutXml, ref object ErrDesc)
        {
            // Stays null on every path, so callers learn the outcome from ErrDesc and the raised
            // error rather than the return value.
            object functionReturnValue = null;

            // 定义变量
            SqlConnection clsDb = new SqlConnection();

            // Clears the VB Err object so a later Err().Description reflects only failures from
            // this call.
            ProjectData.ClearProjectError();

            try
            {

                // 前置变量定义
                int iCount = 0;
                object objLoginInfoC = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                MSXML2.DOMDocumentClass objDom = new MSXML2.DOMDocumentClass();
                // A fresh unopened connection is assigned here so the close checks below can read
                // State even if parsing fails before GetConnection.
                clsDb = new SqlConnection();
                if (objDom.loadXML(Conversions.ToString(InXML)) != true)
                {
                    ErrDesc = "传入的参数错误！";
                }
                else
                {
                    string connStr;
                    // A UserInfo beginning "<u conn" is login XML that must be converted by the
                    // late-bound login object; any other value is used directly as the connection
                    // string.
                    if (Strings.Mid(UserInfo, 1, 7) == "<u conn")
                    {
                        object[] connArgs = new object[] { UserInfo, "", "", ErrDesc };
                        // Marks arguments 0 and 3 as by-reference, so values the late-bound
                        // getConn_NET writes into them can be copied back into UserInfo and
                        // ErrDesc.
                        bool[] copyBack = new bool[] { true, false, false, true };
                        object connResult = NewLateBinding.LateGet(objLoginInfoC, null, "getConn_NET", connArgs, null, null, copyBack);
                        if (copyBack[0])
                        {
                            UserInfo = (string)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(connArgs[0]), typeof(string));
                        }
                        if (copyBack[3])
                        {
                            ErrDesc = RuntimeHelpers.GetObjectValue(connArgs[3]);
                        }
                        connStr = Conversions.ToString(connResult);
                    }
                    else
                    {
                        connStr = UserInfo;
                    }
                    clsDb = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(connStr);
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref clsDb);

                    // 操作参数定义
                    MSXML2.IXMLDOMElement objNode = objDom.documentElement;
                    // A missing attribute comes back as DBNull and becomes an empty string; IIf
                    // evaluates both branches before choosing.
                    string strPrintTypeID = Conversions.ToString(Interaction.IIf(Information.IsDBNull(RuntimeHelpers.GetObjectValue(objNode.getAttribute("fchrPrintTypeID"))), "", RuntimeHelpers.GetObjectValue(objNode.getAttribute("fchrPrintTypeID"))));
                    string strAccountID = Conversions.ToString(Interaction.IIf(Information.IsDBNull(RuntimeHelpers.GetObjectValue(objNode.getAttribute("fchrAccountID"))), "", RuntimeHelpers.GetObjectValue(objNode.getAttribute("fchrAccountID"))));
                    // Doubling apostrophes keeps the account ID a single SQL string literal when
                    // concatenated below.
                    strAccountID = (strAccountID ?? "").Replace("'", "''");
                    // Rewrites the raw ID text into a quoted list such as 'A','B' for the IN
                    // clauses.
                    strPrintTypeID = QuoteIdList(strPrintTypeID);

                    // The first guard counts Item rows for this account that still use any of the
                    // print types; one match blocks the whole delete.
                    string strSql = "SELECT COUNT(1) FROM Item WITH(NOLOCK) WHERE fchrPrintTypeID IN (" + strPrintTypeID + ") AND fchrAccountID = '" + strAccountID + "'";
                    object functionReturnValue1 = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteScalar(clsDb, strSql);
                    iCount = Conversions.ToInteger(UDRP_Helpers.NullToNumber(ref functionReturnValue1));
                    if (iCount > 0)
                    {
                        ErrDesc = "已存在商品档案引用此打印分类，不允许删除！";
                    }
                    else
                    {
                        // The second guard counts PrintTypeDetail rows for the same IDs and
                        // account.
                        strSql = "SELECT COUNT(1) FROM PrintTypeDetail WITH(NOLOCK) WHERE fchrPrintTypeID IN (" + strPrintTypeID + ") AND fchrAccountID = '" + strAccountID + "'";
                        object functionReturnValue2 = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteScalar(clsDb, strSql);
                        iCount = Conversions.ToInteger(UDRP_Helpers.NullToNumber(ref functionReturnValue2));
                        if (iCount > 0)
                        {
                            ErrDesc = "已存在商品类别档案引用此打印分类，不允许删除！";
                        }
                        else
                        {
                            strSql = "";
                            // Both DELETEs go in one batch, detail rows first and then PrintType
                            // rows, on the connection enlisted in this component's transaction.
                            strSql = "DELETE FROM PrintTypeDetail WHERE fchrPrintTypeID IN (" + strPrintTypeID + ") AND fchrAccountID = '" + strAccountID + "';\r\n";
                            strSql = strSql + "DELETE FROM PrintType WHERE fchrPrintTypeID IN (" + strPrintTypeID + ") AND fchrAccountID = '" + strAccountID + "';\r\n";
                            UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(clsDb, strSql);
                            UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref clsDb);
                            clsDb = null;
                            // Votes to commit only after both deletes ran without throwing.
                            SetComplete();
                            return functionReturnValue;
                        }
                    }
                }

                // Reached after a malformed XML or a blocked delete: ErrDesc already holds the
                // reason, the connection is closed if it was opened, and the failure is then
                // raised through RaiseError.
                if (clsDb.State == ConnectionState.Open)
                {
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref clsDb);
                }
                clsDb = null;
                // Err().Description is used only when no specific message was set, so a reason
                // such as the reference check is kept.
                if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                {
                    ErrDesc = Information.Err().Description;
                }
                string message_POP = myUnhandledError;
                string methodName_POP = "DeletePrintType Function";
                UDRP_Helpers.RaiseError(ref message_POP, ref methodName_POP);
            }
            catch (Exception exc)
            {
                // Records the exception in the VB Err object so Err().Description below carries
                // its message.
                ProjectData.SetProjectError(exc);
                if (clsDb.State == ConnectionState.Open)
                {
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref clsDb);
                }
                clsDb = null;
                if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                {
                    ErrDesc = Information.Err().Description;
                }
                string message = myUnhandledError;
                string methodName = "DeletePrintType Function";
                UDRP_Helpers.RaiseError(ref message, ref methodName);
                // Resets the Err state once the error has been reported.
                ProjectData.ClearProjectError();
            }

            return functionReturnValue;
        }
        #endregion
        #endregion

        #region 自定义函数和过程定义
        /// <summary>
        /// Passed as the message to RaiseError, naming the component that failed.
        /// </summary>
        private const string myUnhandledError = "U860RM_Public.ClsPrintType";

        /// <summary>
        /// Scans left to right, producing one quoted item per comma-separated token. Quoted tokens
        /// have doubled quotes unescaped and then re-escaped; unquoted tokens are trimmed. Example:
        /// " 'A''B', N'C' , D " gives 'A''B','C','D'. An empty or null input returns an empty
        /// string, and an empty token between two commas yields ''.
        /// </summary>
        private static string QuoteIdList(string idList)
        {
            List<string> items = new List<string>();
            string s = idList ?? "";
            int i = 0;
            while (i < s.Length)
            {
                while (i < s.Length && char.IsWhiteSpace(s[i])) i++;
                // Stops on trailing whitespace, so "A, " produces only 'A'.
                if (i >= s.Length) break;
                StringBuilder sb = new StringBuilder();
                // An N prefix is dropped only when a quote follows it; otherwise N is part of an
                // unquoted token.
                if ((s[i] == 'N' || s[i] == 'n') && i + 1 < s.Length && s[i + 1] == '\'') i++;
                if (s[i] == '\'')
                {
                    i++;
                    while (i < s.Length)
                    {
                        if (s[i] == '\'')
                        {
                            // A doubled quote inside a quoted token is one literal apostrophe, so
                            // scanning continues instead of ending the token.
                            if (i + 1 < s.Length && s[i + 1] == '\'') { sb.Append('\''); i += 2; continue; }
                            i++;
                            break;
                        }
                        sb.Append(s[i]);
                        i++;
                    }
                    while (i < s.Length && s[i] != ',') i++;
                    // Re-escapes apostrophes so the value stays one SQL literal, whether or not it
                    // came in quoted.
                    items.Add("'" + sb.ToString().Replace("'", "''") + "'");
                }
                else
                {
                    while (i < s.Length && s[i] != ',') { sb.Append(s[i]); i++; }
                    items.Add("'" + sb.ToString().Trim().Replace("'", "''") + "'");
                }
                // Steps past the comma, or past the end, which then ends the outer loop.
                i++;
            }
            return string.Join(",", items.ToArray());
        }
        #endregion
    }
}
