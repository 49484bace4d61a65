/*
 * Deletes one or more ingredient rows for an account from a request given as XML. It runs as a
 * COM-visible COM+ serviced component that requires a transaction. The connection string comes
 * from a late-bound login-info object when UserInfo holds a connection element, and otherwise
 * UserInfo is used directly. The connection is opened through the UDataProvider helpers, one
 * DELETE statement runs, and the component votes to commit. Failures go through ErrDesc and a
 * shared error-raising helper. The declared return value is never assigned, so callers get null
 * and must read ErrDesc.
 */
using MSXML2;
using Microsoft.VisualBasic;
using ADODB;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices;
using System.EnterpriseServices;
using Microsoft.VisualBasic.CompilerServices;
namespace U860RM_Public.U860RM_Public {
    [ComClass("8F445BB2-3AAF-468d-9CFE-1EB9F2CE4335", "6399C8D1-A6D1-4333-9BBE-1763BADC1D16", "8F445BB2-3AAF-468d-9CFE-1EB9F2CE4335")]
    [Transaction(TransactionOption.Required)]
    [GuidAttribute("8F445BB2-3AAF-468d-9CFE-1EB9F2CE4335")]
    [ProgId("U860RM_Public.ClsIngredient")]
    [ClassInterface(ClassInterfaceType.None)]
    public partial class ClsIngredient : ServicedComponent, ClsIngredient._ClsIngredient
    {
        public const string ClassId = "8F445BB2-3AAF-468d-9CFE-1EB9F2CE4335";
        public const string InterfaceId = "6399C8D1-A6D1-4333-9BBE-1763BADC1D16";
        public const string EventsId = "8F445BB2-3AAF-468d-9CFE-1EB9F2CE4335";
        private const string ErrUnknown = "未知错误";
        /// <summary>
        /// Used as the error source name passed to the shared error raiser.
        /// </summary>
        private const string myUnhandledError = "U860RM_Public.ClsIngredient";
        /// <summary>
        /// Expects a root element whose fchrIngredientID attribute lists comma-separated IDs and
        /// whose fchrAccountID attribute names the account. OutXml is not written.
        /// </summary>
        public object DeleteIngredient(string UserInfo, object InXML, ref object OutXml, ref object ErrDesc)
        {
            SqlConnection Conn = default(SqlConnection);
            object DeleteIngredientRet = default(object);
            object objCommon = default(object);
            string ConnString = null;
            string strSql = null;
            string fchrAccountID = null;
            string fchrIngredientID = null;
            string ErrSource = null;
            string ErrProcedure = null;
            DOMDocument Doc = default(DOMDocument);
            IXMLDOMElement Node = default(IXMLDOMElement);
            Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            try
            {
                // Late-bound COM object, created before parsing; it is only called when UserInfo
                // is a connection element.
                objCommon = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                Doc = new DOMDocument();
                Conn = new SqlConnection();
                // When the XML fails to parse, ErrDesc is set and control drops to the error path
                // after the else block, which raises the error.
                if (Doc.loadXML(Conversions.ToString(InXML)) == false)
                {
                    ErrDesc = "传入的参数错误！";
                }
                else
                {
                    // The first seven characters decide whether UserInfo is a connection element
                    // to resolve or already a plain connection string.
                    if (Strings.Mid(UserInfo, 1, 7) == "<u conn")
                    {
                        // Arguments for the late-bound getConn_NET call; CopyBack flags the first
                        // and fourth as by-ref, so only UserInfo and ErrDesc are read back
                        // afterwards.
                        object[] Args = new object[] { UserInfo, "", "", RuntimeHelpers.GetObjectValue(ErrDesc) };
                        bool[] CopyBack = new bool[] { true, false, false, true };
                        object ConnResult = NewLateBinding.LateGet(objCommon, null, "getConn_NET", Args, null, null, CopyBack);
                        if (CopyBack[0])
                        {
                            UserInfo = Conversions.ToString(Conversions.ChangeType(RuntimeHelpers.GetObjectValue(Args[0]), typeof(string)));
                        }
                        if (CopyBack[3])
                        {
                            ErrDesc = RuntimeHelpers.GetObjectValue(Args[3]);
                        }
                        ConnString = Conversions.ToString(ConnResult);
                    }
                    else
                    {
                        ConnString = UserInfo;
                    }
                    Conn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(ConnString);
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Conn);
                    Node = Doc.documentElement;
                    // A missing attribute yields DBNull from getAttribute, which is mapped to an
                    // empty string here.
                    fchrIngredientID = Conversions.ToString(RuntimeHelpers.GetObjectValue(Interaction.IIf(Information.IsDBNull(RuntimeHelpers.GetObjectValue(Node.getAttribute("fchrIngredientID"))), "", RuntimeHelpers.GetObjectValue(Node.getAttribute("fchrIngredientID")))));
                    fchrAccountID = Conversions.ToString(RuntimeHelpers.GetObjectValue(Interaction.IIf(Information.IsDBNull(RuntimeHelpers.GetObjectValue(Node.getAttribute("fchrAccountID"))), "", RuntimeHelpers.GetObjectValue(Node.getAttribute("fchrAccountID")))));
                    // Each ID is trimmed, stripped of surrounding single quotes, has inner quotes
                    // doubled, and is rewrapped. Example: "a, 'b' ,c" becomes 'a','b','c' for the
                    // IN list.
                    string[] IngredientIDs = Strings.Split(fchrIngredientID, ",");
                    for (int i = 0; i < IngredientIDs.Length; i++)
                    {
                        IngredientIDs[i] = "'" + Strings.Replace(Strings.Trim(IngredientIDs[i]).Trim('\''), "'", "''") + "'";
                    }
                    strSql = "";
                    // One statement deletes every listed ID, but only rows that belong to the
                    // given account.
                    strSql = strSql + "DELETE FROM Ingredient WHERE fchrIngredientID IN (" + string.Join(",", IngredientIDs) + ") AND fchrAccountID = '" + Strings.Replace(fchrAccountID, "'", "''") + "';\r\n";
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Conn, strSql);
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Conn);
                    Conn = null;
                    // Votes to commit the transaction once the delete has run and the connection
                    // is closed.
                    SetComplete();
                    return DeleteIngredientRet;
                }
                // Reached only after an XML load failure; the connection was created but not
                // opened, so the close is skipped unless it is open.
                if (Conn.State == ConnectionState.Open)
                {
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Conn);
                }
                Conn = null;
                Doc = null;
                Node = null;
                // Keeps any message already in ErrDesc, such as the bad-parameter text, and only
                // falls back to the VB Err description when it is empty.
                if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                {
                    ErrDesc = Information.Err().Description;
                }
                ErrSource = myUnhandledError;
                ErrProcedure = "DeleteIngredient Function";
                // Hands the class and procedure names to the shared helper that raises the error
                // to the caller.
                UDRP_Helpers.RaiseError(ref ErrSource, ref ErrProcedure);
            }
            catch (Exception _e1)
            {
                // Stores the exception in the VB Err object so the Err().Description read below
                // carries its message.
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(_e1);
                if (Conn.State == ConnectionState.Open)
                {
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Conn);
                }
                Conn = null;
                Doc = null;
                Node = null;
                // As on the normal failure path, an existing ErrDesc is preserved; it is only
                // filled from the caught exception when empty.
                if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                {
                    ErrDesc = Information.Err().Description;
                }
                ErrSource = myUnhandledError;
                ErrProcedure = "DeleteIngredient Function";
                UDRP_Helpers.RaiseError(ref ErrSource, ref ErrProcedure);
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }
            return DeleteIngredientRet;
        }
        protected override void Activate()
        {
        }

        protected override bool CanBePooled()
        {
            // Returns false, so instances are never pooled.
            bool CanBePooled = default(bool);
            return CanBePooled;
        }

        protected override void Deactivate()
        {
        }
        public ClsIngredient()
        {
        }

        private void SetAbort()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetAbort();
            }
        }

        /// <summary>
        /// Commit vote, cast only when running inside a COM+ transaction.
        /// </summary>
        private void SetComplete()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetComplete();
            }
        }

        /// <summary>
        /// COM dispatch interface listing SaveIngredient at dispatch ID 1 and DeleteIngredient at
        /// dispatch ID 2.
        /// </summary>
        [Guid("6399C8D1-A6D1-4333-9BBE-1763BADC1D16")]
        [ComVisible(true)]
        public interface _ClsIngredient
        {
            [DispIdAttribute(1)]
            object SaveIngredient(string UserInfo, object InXML, ref object OutXml, ref object ErrDesc);
            [DispIdAttribute(2)]
            object DeleteIngredient(string UserInfo, object InXML, ref object OutXml, ref object ErrDesc);
        }
    }
}
