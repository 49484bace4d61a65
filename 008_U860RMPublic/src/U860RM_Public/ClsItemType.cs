/*
 * Declares a transactional COM+ serviced component whose dispatch interface offers SaveItemType.
 * Its instances are not pooled. SetAbort and SetComplete cast a transaction vote only when a
 * transaction is active.
 */
using System;
using System.EnterpriseServices;
using System.Runtime.InteropServices;
using MSXML2;
using ADODB;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace U860RM_Public.U860RM_Public
{
    [ComClass("B8E4BFF2-2654-448d-9E6B-3034918EDE39", "2A8F737D-9EF8-4495-AC8E-21BF7DCCF8F1", "B8E4BFF2-2654-448d-9E6B-3034918EDE39"), Transaction(TransactionOption.Required), Guid("B8E4BFF2-2654-448d-9E6B-3034918EDE39"), ProgId("U860RM_Public.ClsItemType"), ClassInterface(ClassInterfaceType.None)]
    public partial class ClsItemType : ServicedComponent, ClsItemType._ClsItemType
    {
        /// <summary>
        /// ClassId and EventsId match the class Guid attribute, and InterfaceId matches the Guid on
        /// _ClsItemType.
        /// </summary>
        public const string ClassId = "B8E4BFF2-2654-448d-9E6B-3034918EDE39";
        public const string InterfaceId = "2A8F737D-9EF8-4495-AC8E-21BF7DCCF8F1";
        public const string EventsId = "B8E4BFF2-2654-448d-9E6B-3034918EDE39";

        private const string ErrUnknown = "未知错误";

        private const string myUnhandledError = "U860RM_Public.ClsItemType";

        public ClsItemType()
        {
            
        }

        protected override void Activate()
        {
            
        }

        /// <summary>
        /// Returns false, so instances are not pooled after deactivation.
        /// </summary>
        protected override bool CanBePooled()
        {
            bool CanBePooled = default;
            return CanBePooled;
        }

        protected override void Deactivate()
        {
            
        }

        void SetAbort()
        {
            if (ContextUtil.IsInTransaction)
                ContextUtil.SetAbort();
        }

        void SetComplete()
        {
            if (ContextUtil.IsInTransaction)
                ContextUtil.SetComplete();
        }

        [Guid("2A8F737D-9EF8-4495-AC8E-21BF7DCCF8F1"), ComVisible(true)]
        public interface _ClsItemType
        {
            /// <summary>
            /// DispId 1 is the identifier late-bound clients use for SaveItemType.
            /// </summary>
            [DispId(1)]
            object SaveItemType(string UserInfo, object InXML, ref object OutXml, ref object ErrDesc);
        }
    }
}
