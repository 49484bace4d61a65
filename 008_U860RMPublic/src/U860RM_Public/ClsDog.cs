/*
 * Reads a single trade setting for the caller from a system parameter table through an ADO command
 * on the connection the caller passes in. It runs as a COM-visible COM+ serviced component that
 * requires a transaction. Lookup failures come back through the by-ref error string, not as
 * exceptions. The class also declares a native entry point and helpers that cast a transaction
 * vote. It turns off object pooling.
 */
using Microsoft.VisualBasic;
using ADODB;
using System;
using System.Data;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.EnterpriseServices;
using Microsoft.VisualBasic.CompilerServices;
namespace U860RM_Public.U860RM_Public {
    [ComClass("8892ED09-0FA5-48DA-861C-E4CE059E2F6B", "445A7ED8-B790-4618-9185-88558D96AD1D", "8892ED09-0FA5-48DA-861C-E4CE059E2F6B")]
    [Guid("8892ED09-0FA5-48DA-861C-E4CE059E2F6B"), Transaction(TransactionOption.Required)]
    [ProgId("U860RM_Public.ClsDog")]
    [ClassInterface(ClassInterfaceType.None)]
    public partial class ClsDog : ServicedComponent, ClsDog._ClsDog
    {
        public ClsDog()
        {
        }

        /// <summary>
        /// Returns the fchrValue of the U8DRP_SYS_Trade row as a string. When no row exists, strErr
        /// gets a not-found message and the method returns null rather than "", because
        /// GetTradeResult is only assigned on success. AccountID is not used in the query.
        /// </summary>
        private string GetTrade(Connection conn, string AccountID, ref string strErr)
        {
            Recordset Rs = default(Recordset);
            Command Cmd = default(Command);
            string sql = null;
            string getTradeRet = null;
            string GetTradeResult = null;
            object RecordsAffected = null;
            object Parameters = Missing.Value;
            // Resets the VB Err object so the Err().Description read later comes from this call
            // and not an earlier one.
            Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            try
            {
                Cmd = new Command();
                sql = "Select fchrValue From U8DRP_EntData.dbo.sys_UserPara With (NOLOCK) Where fchrItem='U8DRP_SYS_Trade'";
                Cmd.let_ActiveConnection(conn);
                Cmd.CommandType = CommandTypeEnum.adCmdText;
                Cmd.CommandText = sql;
                // The -1 options value leaves the ADO execute options unspecified, so the command
                // text is interpreted by CommandType alone.
                Rs = Cmd.Execute(out RecordsAffected, ref Parameters, -1);
                if (Rs.EOF == true)
                {
                    getTradeRet = "";
                    strErr = "没有找到参数企业经营行业";
                }
                else
                {
                    getTradeRet = Conversions.ToString(RuntimeHelpers.GetObjectValue(Rs.Fields[0].Value));
                    GetTradeResult = getTradeRet;
                    Cmd = null;
                    Rs = null;
                    return GetTradeResult;
                }
                Cmd = null;
                Rs = null;
                getTradeRet = "";
                // strErr is already filled by the not-found branch, so this generic internal-error
                // text is only written when no earlier message exists.
                if (Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：判断企业经营行业失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
            }
            catch (Exception _e1)
            {
                // Records the exception in the VB Err object, so Err().Description below holds its
                // message.
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(_e1);
                Cmd = null;
                Rs = null;
                getTradeRet = "";
                if (Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：判断企业经营行业失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }
            return GetTradeResult;
        }

        /// <summary>
        /// Native function taking a string by reference; VBByRefStr lets the native side write a
        /// changed value back into the caller's variable.
        /// </summary>
        [DllImport("SGV_SD.dll", CharSet=CharSet.Ansi, SetLastError=true, ExactSpelling=true)]
        private static extern int M80Right([MarshalAs(UnmanagedType.VBByRefStr)] ref string decode);
        /// <summary>
        /// Votes to abort the current COM+ transaction, and does nothing when no transaction is
        /// active.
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
        protected override void Activate()
        {
        }

        protected override void Deactivate()
        {
        }

        /// <summary>
        /// default(bool) is false, so COM+ never pools instances of this class.
        /// </summary>
        protected override bool CanBePooled()
        {
            bool CanBePooled = default(bool);
            return CanBePooled;
        }

        /// <summary>
        /// These constants repeat the GUIDs in the ComClass attribute; the class and events IDs
        /// share one value.
        /// </summary>
        public const string ClassId = "8892ED09-0FA5-48DA-861C-E4CE059E2F6B";
        public const string InterfaceId = "445A7ED8-B790-4618-9185-88558D96AD1D";
        public const string EventsId = "8892ED09-0FA5-48DA-861C-E4CE059E2F6B";

        /// <summary>
        /// Dispatch interface exposed to COM; the DispId pins the member's dispatch number for
        /// late-bound callers.
        /// </summary>
        [ComVisible(true)]
        [Guid("445A7ED8-B790-4618-9185-88558D96AD1D")]
        public interface _ClsDog
        {
            [DispIdAttribute(1)]
            int GetUserNumber(Connection conn, string AccountID, ref string strErr);
        }
    }
}
