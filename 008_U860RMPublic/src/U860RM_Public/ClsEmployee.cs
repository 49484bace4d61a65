/*
 * Checks whether an employee code is already taken inside one account. It does this by querying
 * the Employee table through an ADO command on the caller's connection. The class is a COM-visible
 * COM+ serviced component that requires a transaction. It has helpers that cast a commit or abort
 * vote only inside a transaction, and it disables pooling. The check reports its outcome as a bool
 * and puts any message in a by-ref error string. Exceptions are caught and turned into that
 * message.
 */
using Microsoft.VisualBasic;
using ADODB;
using System;
using System.Data;
using System.Runtime.InteropServices;
using System.Reflection;
using System.EnterpriseServices;
using Microsoft.VisualBasic.CompilerServices;
namespace U860RM_Public.U860RM_Public {
    [Transaction(TransactionOption.Required)]
    [ProgId("U860RM_Public.ClsEmployee")]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("3A02B0A6-36B3-4877-B32D-5CA45F0B8497")]
    [ComClass("3A02B0A6-36B3-4877-B32D-5CA45F0B8497", "14F74546-5FFB-45B9-8C53-C74C30E0EB85", "3A02B0A6-36B3-4877-B32D-5CA45F0B8497")]
    public partial class ClsEmployee : ServicedComponent, ClsEmployee._ClsEmployee
    {
        private const string ErrUnknown = "未知错误";
        /// <summary>
        /// Holds this class's full name as an error source label.
        /// </summary>
        private const string myUnhandledError = "U860RM_Public.ClsEmployee";
        /// <summary>
        /// Returns true when Code is free within AccountID. With an empty ID, any employee holding
        /// the code counts as a duplicate. With an ID, that employee's own row is excluded, so an
        /// edited record may keep its code. Example: ID "E1", Code "001"; another employee with
        /// code "001" in the same account gives false plus the duplicate message.
        /// </summary>
        private bool verifyPK(Connection Conn, string AccountID, string ID, string Code, ref string strErr)
        {
            ADODB.Command Cmd = default(ADODB.Command);
            bool isRepeat = default(bool);
            ADODB.Recordset Rs = default(ADODB.Recordset);
            string sql = null;
            bool verifyPKRet = default(bool);
            object RecordsAffected = null;
            object Parameters = Missing.Value;
            Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            try
            {
                Cmd = new ADODB.Command();
                if (string.IsNullOrEmpty(ID))
                {
                    // Single quotes in values are doubled before they are placed inside the quoted
                    // SQL literals.
                    sql = "Select top 1 fchrEmployeeID FROM Employee WITH (NOLOCK) WHERE fchrEmployeeCode='" + Strings.Replace(Code, "'", "''") + "'";
                }
                else
                {
                    sql = "Select top 1 fchrEmployeeID FROM Employee WITH (NOLOCK) WHERE fchrEmployeeID<>'" + Strings.Replace(ID, "'", "''") + "' AND fchrEmployeeCode='" + Strings.Replace(Code, "'", "''") + "'";
                }
                // The account filter is appended to both query forms, so duplicates are only
                // searched within the same account.
                sql = sql + " AND fchrAccountID='" + Strings.Replace(AccountID, "'", "''") + "'";
                Cmd.let_ActiveConnection(Conn);
                Cmd.CommandType = CommandTypeEnum.adCmdText;
                Cmd.CommandText = sql;
                Rs = Cmd.Execute(out RecordsAffected, ref Parameters, -1);
                // Any returned row means the code is already used; TOP 1 keeps the probe to at
                // most one row.
                if (Rs.EOF == true)
                {
                    isRepeat = false;
                }
                else
                {
                    isRepeat = true;
                }
                Cmd = null;
                Rs = null;
                if (isRepeat == true)
                {
                    verifyPKRet = false;
                    strErr = "编码重复，请重新输入！";
                }
                else
                {
                    // The no-duplicate case returns here, so the code below only runs after a
                    // duplicate is found.
                    verifyPKRet = true;
                    return verifyPKRet;
                }
                Cmd = null;
                Rs = null;
                verifyPKRet = false;
                // The duplicate branch has already set strErr, so the generic internal-error text
                // only fills an empty message.
                if (Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：判断是否重复失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
            }
            catch (Exception _e1)
            {
                // Puts the exception into the VB Err object so its Description can be copied into
                // strErr.
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(_e1);
                Cmd = null;
                Rs = null;
                verifyPKRet = false;
                if (Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：判断是否重复失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }
            return verifyPKRet;
        }

        public const string ClassId = "3A02B0A6-36B3-4877-B32D-5CA45F0B8497";
        public const string InterfaceId = "14F74546-5FFB-45B9-8C53-C74C30E0EB85";
        public const string EventsId = "3A02B0A6-36B3-4877-B32D-5CA45F0B8497";
        protected override void Activate()
        {
        }

        protected override bool CanBePooled()
        {
            // Returns false, so COM+ does not pool these objects.
            bool CanBePooled = default(bool);
            return CanBePooled;
        }

        protected override void Deactivate()
        {
        }
        public ClsEmployee()
        {
        }

        /// <summary>
        /// Abort vote, cast only when a COM+ transaction is active.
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

        /// <summary>
        /// COM dispatch interface for this class, declaring SaveReceipt at dispatch ID 1.
        /// </summary>
        [ComVisible(true)]
        [Guid("14F74546-5FFB-45B9-8C53-C74C30E0EB85")]
        public interface _ClsEmployee
        {
            [DispIdAttribute(1)]
            object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);
        }
    }
}
