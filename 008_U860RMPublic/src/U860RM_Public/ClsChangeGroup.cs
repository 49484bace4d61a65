/*
 * Declares a COM+ serviced component that requires a transaction and exposes a change-group save
 * and a delete-limit check through the _ClsChangeGroup dispatch interface. Its private SetAbort
 * and SetComplete helpers vote on the surrounding transaction only when one exists, and instances
 * are never returned to an object pool.
 */
using System;
using System.EnterpriseServices;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using MSXML2;

namespace U860RM_Public.U860RM_Public
{
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("3ED3A86D-F2CA-439c-A57A-3EDB1317286C")]
    [ProgId("U860RM_Public.ClsChangeGroup")]
    [Transaction(TransactionOption.Required)]
    [ComClass(ClsChangeGroup.ClassId, ClsChangeGroup.InterfaceId, ClsChangeGroup.EventsId)]
    public partial class ClsChangeGroup : ServicedComponent, ClsChangeGroup._ClsChangeGroup
    {
        /// <summary>
        /// These GUIDs feed the ComClass attribute, and ClassId and EventsId equal the class's Guid
        /// attribute; changing any of them breaks existing COM registrations.
        /// </summary>
        public const string ClassId = "3ED3A86D-F2CA-439c-A57A-3EDB1317286C";
        public const string InterfaceId = "1293DDC0-3BE9-4d7b-9C3B-37325B92C76E";
        public const string EventsId = "3ED3A86D-F2CA-439c-A57A-3EDB1317286C";

        private const string ErrUnknown = "未知错误";

        private const string myUnhandledError = "U860RM_Public.ClsChangeGroup";

        public ClsChangeGroup()
        {
        }

        protected override void Activate()
        {
        }

        /// <summary>
        /// Returning false stops COM+ from pooling instances, so each activation gets a fresh
        /// object.
        /// </summary>
        protected override bool CanBePooled()
        {
            bool functionReturnValue = false;
            return functionReturnValue;
        }

        protected override void Deactivate()
        {
        }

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

        [Guid("1293DDC0-3BE9-4d7b-9C3B-37325B92C76E")]
        [ComVisible(true)]
        public interface _ClsChangeGroup
        {
            /// <summary>
            /// DispIds fix the dispatch numbers that late-bound COM callers use, so keep them
            /// stable when editing the interface.
            /// </summary>
            [DispId(1)]
            object SaveChangeGroup(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);

            [DispId(2)]
            bool CheckDeleteLimit(ADODB.Connection Conn, string ReceiptID, ref string strErr);
        }
    }
}
