/*
 * Generates a batch of change numbers inside a COM+ transaction. BatchGenChangeNo passes the
 * request's values to a stored procedure and returns its results as XML. It first uses a
 * login-info COM object to turn UserInfo into a connection string and opens the SQL connection. It
 * then copies eleven root-element attributes into an InputMessage, runs
 * dbo.s_U8RM_ChangeNoBatchGen and reads two input-output parameters back into OutXML. Success
 * votes SetComplete, while a connection-lookup error or any exception votes SetAbort and leaves a
 * message in ErrDesc.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.EnterpriseServices;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using MSXML2;
using UFIDA.U8.DRP.Lib.Base.Common.UData;

namespace U860RM_Public.U860RM_Public
{
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("16F7FC5D-BCF1-4e88-AACA-9EBD04371144")]
    [ProgId("U860RM_Public.ClsChangeNo")]
    [Transaction(TransactionOption.Required)]
    [ComClass(ClsChangeNo.ClassId, ClsChangeNo.InterfaceId, ClsChangeNo.EventsId)]
    public partial class ClsChangeNo : ServicedComponent, ClsChangeNo._ClsChangeNo
    {
        public const string ClassId = "16F7FC5D-BCF1-4e88-AACA-9EBD04371144";
        public const string InterfaceId = "38F98AA6-CCB4-489e-B15B-63FB77567F59";
        public const string EventsId = "16F7FC5D-BCF1-4e88-AACA-9EBD04371144";

        /// <summary>
        /// 参数信息结构类型
        /// </summary>
        private struct InputMessage
        {
            /// <summary>
            /// Record1 to Record11 hold, in order, MinNum, MaxNum, FString, BString, OrgID,
            /// fdtmStartDate, fdtmEndDate, fchrGroupIDS, fchrItemID, flotPrice and OptionType from
            /// the request.
            /// </summary>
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
        }

        public ClsChangeNo()
        {
            getms = new U8RM_LanguageLib.GetMessage();
        }

        public object BatchGenChangeNo(string UserInfo, object inXML, ref object OutXML, ref object ErrDesc)
        {
            // Never assigned, so the method always returns null; callers read OutXML and ErrDesc
            // instead.
            object functionReturnValue = null;
            InputMessage arg = default(InputMessage);
            System.Data.SqlClient.SqlConnection Conn = new System.Data.SqlClient.SqlConnection();
            string strConn;
            string Record = null;
            string Value;

            // Late-bound, so getConn_NET is resolved at run time against the LoginInfoC COM
            // object.
            dynamic UiLogin;

            try
            {
                // Clears the Visual Basic Err object, whose Description the connection-error
                // branch reports.
                Information.Err().Clear();

                //获得ADO联接信息相关参数


                DOMDocument Xmldoc = new DOMDocument();
                UiLogin = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");

                Xmldoc.loadXML(Convert.ToString(inXML));
                // Nothing appends to Record, so on success ErrDesc is emptied and both failure
                // paths take the system-error message.
                Record = ""; //记录日志信息
                // getConn_NET reports a lookup failure by writing into ErrDesc, which decides the
                // branch below.
                strConn = Convert.ToString(UiLogin.getConn_NET(UserInfo, "", "", ref ErrDesc));
                Conn = UDataProvider.GetConnection(strConn);
                UDataProvider.OpenConnection(ref Conn);

                // An empty ErrDesc means the connection string was obtained; otherwise the
                // procedure is skipped and the transaction aborted.
                if (Convert.ToString(ErrDesc) == "")
                {
                    Value = Convert.ToString(Xmldoc.documentElement.getAttribute("MinNum"));
                    arg.Record1 = Value;
                    Value = Convert.ToString(Xmldoc.documentElement.getAttribute("MaxNum"));
                    arg.Record2 = Value;
                    Value = Convert.ToString(Xmldoc.documentElement.getAttribute("FString"));
                    arg.Record3 = Value;
                    Value = Convert.ToString(Xmldoc.documentElement.getAttribute("BString"));
                    arg.Record4 = Value;
                    Value = Convert.ToString(Xmldoc.documentElement.getAttribute("OrgID"));
                    arg.Record5 = Value;
                    Value = Convert.ToString(Xmldoc.documentElement.getAttribute("fdtmStartDate"));
                    arg.Record6 = Value;
                    Value = Convert.ToString(Xmldoc.documentElement.getAttribute("fdtmEndDate"));
                    arg.Record7 = Value;
                    Value = Convert.ToString(Xmldoc.documentElement.getAttribute("fchrGroupIDS"));
                    arg.Record8 = Value;
                    Value = Convert.ToString(Xmldoc.documentElement.getAttribute("fchrItemID"));
                    arg.Record9 = Value;
                    Value = Convert.ToString(Xmldoc.documentElement.getAttribute("flotPrice"));
                    arg.Record10 = Value;
                    Value = Convert.ToString(Xmldoc.documentElement.getAttribute("OptionType"));
                    arg.Record11 = Value;

                    string strSP = @"dbo.s_U8RM_ChangeNoBatchGen";
                    // Order matters because the two InputOutput parameters are read back by index
                    // 11 and 12; the 1000-space initial value sizes the card-code string the
                    // procedure can return.
                    SqlParameter[] sqlParams = {
                    new SqlParameter("@MinNum",arg.Record1) ,
                    new SqlParameter("@MaxNum",arg.Record2) ,
                    new SqlParameter("@FString",arg.Record3) ,
                    new SqlParameter("@BString",arg.Record4) ,
                    new SqlParameter("@CurOrgID",arg.Record5) ,
                    new SqlParameter("@fdtmStartDate",arg.Record6) ,
                    new SqlParameter("@fdtmEndDate",arg.Record7),
                    new SqlParameter("@fchrGroupIDS",arg.Record8),
                    new SqlParameter("@fchrItemID",arg.Record9),
                    new SqlParameter("@flotPrice",arg.Record10),
                    new SqlParameter("@OptionType",arg.Record11),
                    new SqlParameter("@NumOfHasExist",(object)0) { DbType=DbType.Int32,Direction=ParameterDirection.InputOutput},
                    new SqlParameter("@StrHasExistCardCode",new string(' ',1000)) { DbType=DbType.String,Direction=ParameterDirection.InputOutput}  // 返回信息：卡号组   
                    };
                    // After this returns, sqlParams[11] and [12] hold what the procedure wrote;
                    // for example 2 and a code list give OutXML <Ret NumOfHasExist='2'
                    // CardCodesHasExist='...'/>.
                    UDataProvider.ExecuteNonQuery(Conn, strSP, sqlParams, CommandType.StoredProcedure);

                    //--------------------------------
                    OutXML = @"<Ret NumOfHasExist='" + sqlParams[11].Value.ToString()
                    + @"' CardCodesHasExist='" + sqlParams[12].Value.ToString()// 卡号组     
                    + @"'/>";
                    ErrDesc = Strings.Trim(Record);
                    // Commit is voted last, so an exception while building OutXML goes to the
                    // catch and aborts instead.
                    UDataProvider.CloseConnection(ref Conn);
                    Conn = null;
                    SetComplete();
                }
                else
                {
                    Conn = null;
                    if (string.IsNullOrEmpty(Record))
                    {
                        // ErrDesc is replaced by a fixed prefix plus Err().Description,
                        // overwriting the text getConn_NET returned.
                        ErrDesc = "系统错误：" + Information.Err().Description;
                    }
                    else
                    {
                        ErrDesc = Strings.Trim(Record);
                    }
                    SetAbort();
                }
            }
            catch (Exception exc)
            {
                // Exceptions from XML loading, COM creation, the connection or the procedure land
                // here. ErrDesc gets the prefix plus the exception message, and the transaction
                // votes to abort.
                Conn = null;
                if (string.IsNullOrEmpty(Record))
                {
                    ErrDesc = "系统错误：" + exc.Message;
                }
                else
                {
                    ErrDesc = Strings.Trim(Record);
                }
                SetAbort();
                Information.Err().Clear();
            }
            return functionReturnValue;
        }


        protected override void Activate()
        {
        }

        /// <summary>
        /// Not pooled, so COM+ creates a new instance per activation, and each one builds its own
        /// GetMessage in the constructor.
        /// </summary>
        protected override bool CanBePooled()
        {
            bool functionReturnValue = false;
            return functionReturnValue;
        }

        protected override void Deactivate()
        {
        }

        /// <summary>
        /// These helpers vote only when COM+ has placed the call in a transaction, which the
        /// Transaction(Required) attribute requests.
        /// </summary>
        private void SetAbort()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetAbort();
            }
        }

        private void SetComplete()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetComplete();
            }
        }
        private const string ErrUnknown = "未知错误";

        private const string myUnhandledError = "U860RM_Public.ClsChangeNo";

        private object getms;

        [ComVisible(true)]
        [Guid("38F98AA6-CCB4-489e-B15B-63FB77567F59")]
        public interface _ClsChangeNo
        {
            /// <summary>
            /// DispIds fix the COM dispatch numbers, with BatchGenChangeNo as entry 2; late-bound
            /// callers depend on them staying unchanged.
            /// </summary>
            [DispId(1)]
            object SetChangeNoStopOrStart(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [DispId(2)]
            object BatchGenChangeNo(string UserInfo, object inXML, ref object OutXML, ref object ErrDesc);

            [DispId(3)]
            object SetChangeNoDistribute(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [DispId(4)]
            object SetChangeNoUseStatus(string connstring, object strInxml, ref object strOutXml, ref object ErrDesc);
        }
    }
}
