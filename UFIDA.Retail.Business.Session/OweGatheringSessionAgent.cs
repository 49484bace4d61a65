/*
 * Session agent for owe-gathering vouchers. It stores sessions under OweGatheringVouchOL (fintType
 * 2), reads the stored data as an OweGatheringSession, and always updates owe relations in
 * Gathering mode.
 */
using System;
using System.Data;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Session.VouchSession;

namespace UFIDA.Retail.Business.Session
{
    /// <summary>
    /// 挂账收款单的会话
    /// </summary>
    public class OweGatheringSessionAgent : VouchSessionAgent
    {
        public OweGatheringSessionAgent()
        {
            vouchType = VouchDataType.OweGatheringVouchOL;
        }

        private OweGatheringSession Session
        {
            get { return data as OweGatheringSession; }
        }

        /// <summary>
        /// 会话中的挂账收款单已在本地保存时不需补存（1），否则需要（0）；会话数据不全时为 -99
        /// </summary>
        public override int CheckSession()
        {
            OweGatheringSession session = Session;
            // Only the gathering voucher ID is needed here, whereas GatheringSessionAgent also
            // requires bulkDataSet.
            if (session == null || string.IsNullOrEmpty(session.gatheringVouchID))
            {
                return -99;
            }
            return IsVouchSaved("GatheringVouch", "fchrGatheringVouchID", session.gatheringVouchID) ? 1 : 0;
        }

        /// <summary>
        /// 交易单据上传在线：先记入会话（BeforeUpdateHandle），再更新挂账核销关系
        /// </summary>
        public bool UpdateOweRelations(IDbTransaction transaction, int backType, ref string message)
        {
            // The BeforeUpdateHandle hook runs first in the same transaction; a false result
            // returns before the relations are updated.
            if (BeforeUpdateHandle != null && !BeforeUpdateHandle(transaction, ref message))
            {
                return false;
            }
            return BusinessHelper.DoUpdateOweRelations(transaction, Session.onLineDataSet, backType,
                OweRelationMode.Gathering, ref message);
        }
    }
}
