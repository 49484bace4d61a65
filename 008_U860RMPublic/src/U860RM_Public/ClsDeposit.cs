/*
 * Defines a COM-visible serviced component that runs inside a required COM+ transaction and is
 * never pooled. The _ClsDeposit interface fixes the dispatch IDs through which COM clients reach
 * its four operations, each of which reports results through ref parameters. The private SetAbort
 * and SetComplete helpers cast the transaction vote, and each does nothing when the call is not
 * inside a transaction.
 */
using System;
using System.EnterpriseServices;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Web.Services;
using ADODB;
using MSXML2;
using U8RM_LanguageLib;
using UFIDA.U8.DRP;
using UFIDA.U8.DRP.Lib.Base.Common.UData;
using _Connection = ADODB._Connection;
using _Recordset = ADODB._Recordset;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace U860RM_Public.U860RM_Public
{
    [Transaction(TransactionOption.Required)]
    [ProgId("U860RM_Public.ClsDeposit")]
    [Guid("7F568CCD-9E25-48FC-92EA-51E37172250A")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComClass("7F568CCD-9E25-48FC-92EA-51E37172250A", "BFE5C48B-62BB-411A-81A3-DEACA6DA68B7", "7F568CCD-9E25-48FC-92EA-51E37172250A")]
    public partial class ClsDeposit : ServicedComponent, ClsDeposit._ClsDeposit
    {
        /// <summary>
        /// These GUIDs repeat the ones in the Guid and ComClass attributes, so a change here must
        /// be made there too.
        /// </summary>
        public const string ClassId = "7F568CCD-9E25-48FC-92EA-51E37172250A";
        public const string InterfaceId = "BFE5C48B-62BB-411A-81A3-DEACA6DA68B7";
        public const string EventsId = "7F568CCD-9E25-48FC-92EA-51E37172250A";
        private const string ErrUnknown = "未知错误";
        private const string myUnhandledError = "U860RM_Public.ClsDeposit";
        private object getms;

        public ClsDeposit()
        {
            // Each instance gets its own GetMessage object, held as a plain object.
            getms = new GetMessage();
        }

        protected override void Activate()
        {
        }

        protected override bool CanBePooled()
        {
            // Returning false makes COM+ discard each instance after use instead of returning it
            // to a pool.
            return false;
        }

        protected override void Deactivate()
        {
        }

        private void SetAbort()
        {
            // The IsInTransaction check limits the vote to calls that actually run in a
            // transaction context.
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

        [ComVisible(true), Guid("BFE5C48B-62BB-411A-81A3-DEACA6DA68B7")]
        public interface _ClsDeposit
        {
            /// <summary>
            /// Late-bound COM callers bind to these DispId numbers, so renumbering them changes the
            /// contract.
            /// </summary>
            [DispId(1)]
            object CheckLicense(string LicenseCode, ref object ErrDesc);

            [DispId(2)]
            object GetUserInfo_OL(string inXmlData, ref object outXmlData, ref object errdesc);

            [DispId(3)]
            object SaveDepositVouch(string connstring, string inXML, ref object outXml, ref object ErrDesc);

            [DispId(4)]
            object SaveDepositAdjust(string connstring, string inXML, ref object outXml, ref object ErrDesc);
        }
    }
}
