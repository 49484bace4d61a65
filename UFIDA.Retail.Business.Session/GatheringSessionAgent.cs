/*
 * Ties the shared session store to gathering vouchers. Sessions are stored as GatheringVouch, the
 * stored data is read as a GatheringSession, and the check methods look its voucher IDs up in the
 * local tables to decide whether an interrupted save must be repeated.
 */
using System;
using System.Data;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Session.VouchSession;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Business.Session
{
    /// <summary>
    /// 收款单的会话
    /// </summary>
    public class GatheringSessionAgent : VouchSessionAgent
    {
        public GatheringSessionAgent()
        {
            // GatheringVouch has the same value as Gathering, so these session rows are stored
            // under fintType 1.
            vouchType = VouchDataType.GatheringVouch;
        }

        private GatheringSession Session
        {
            get { return data as GatheringSession; }
        }

        /// <summary>
        /// 会话中的收款单已在本地保存时不需补存（1），否则需要（0）；会话数据不全时为 -99
        /// </summary>
        public override int CheckSession()
        {
            GatheringSession session = Session;
            // A session without bulkDataSet returns -99 even when its voucher IDs are filled.
            if (session == null || session.bulkDataSet == null)
            {
                return -99;
            }
            // The gathering voucher ID takes precedence; the retail voucher ID is checked only
            // when no gathering ID was recorded.
            if (!string.IsNullOrEmpty(session.gatheringVouchID))
            {
                return IsVouchSaved("GatheringVouch", "fchrGatheringVouchID", session.gatheringVouchID) ? 1 : 0;
            }
            return IsVouchSaved("RetailVouch", "fchrRetailVouchID", session.retailVouchID) ? 1 : 0;
        }

        /// <summary>
        /// 电商订单的会话：订单已在本地生成零售单时不需补存（1），否则需要（0）
        /// </summary>
        public int CheckPickUpSession(O2OOrderQueryParams orderParam)
        {
            GatheringSession session = Session;
            if (session == null || session.bulkDataSet == null || !session.bulkDataSet.Tables.Contains("GatheringVouch"))
            {
                return -99;
            }
            // Returns 0 at the first unsaved gathering voucher; an empty GatheringVouch table
            // finds none and gives 1.
            foreach (DataRow row in session.bulkDataSet.Tables["GatheringVouch"].Rows)
            {
                if (!IsVouchSaved("GatheringVouch", "fchrGatheringVouchID", Tools.GetStringColumnValue(row["fchrGatheringVouchID"])))
                {
                    return 0;
                }
            }
            return 1;
        }

        /// <summary>
        /// 交易单据上传在线：先记入会话（BeforeUpdateHandle），再更新挂账核销关系
        /// </summary>
        public bool UpdateOweRelations(IDbTransaction transaction, int backType, bool isBack, ref string message)
        {
            // A null hook is skipped; a hook returning false stops before any owe relation is
            // touched, and its message is passed back.
            if (BeforeUpdateHandle != null && !BeforeUpdateHandle(transaction, ref message))
            {
                return false;
            }
            return BusinessHelper.DoUpdateOweRelations(transaction, Session.onLineDataSet, backType,
                isBack ? OweRelationMode.Gathering : OweRelationMode.Retail, ref message);
        }
    }
}
