/*
 * Holds the data of one owe-gathering voucher for binary serialization into a VouchSession row. It
 * has fewer fields than GatheringSession: the retail-voucher, presell and discount fields are left
 * out. Every field is serialized, and onLineDataSet starts as an empty DataSet.
 */
using System;
using System.Collections;
using System.Data;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.Business.Session
{
    /// <summary>
    /// 挂账收款单的保存数据（OweGatheringDataHelper 保存）
    /// </summary>
    [Serializable]
    public class OweGatheringSession : ISerializableData
    {
        /// <summary>核销的零售单ID（逗号分隔）</summary>
        public string retailVouchIDs = "";
        /// <summary>
        /// OweGatheringSessionAgent.CheckSession returns -99 while this is empty, so it must be set
        /// before the session is checked.
        /// </summary>
        public string gatheringVouchID = "";
        public string gatheringVouchNo = "";
        public DateTime billDate = DateTime.Now;
        public DataTable dtGridView;
        public DataSet billData;
        public DataSet bulkDataSet;
        public DataSet onLineDataSet = new DataSet();
        public OweCustomer oweCustomer;
        public string payString = "";
        public string commentText = "";
        public string cashSettleID = "";
        public Hashtable savingCards;
        public string GatheringDetailID = "";
        public string retailSerialNoXml = "";
        public string gatheringSerialNoXml = "";
        public double RealMoney = 0;
        public double EffectMoney = 0;
        public double TotalRealMoney = 0;
        public int iOffLine = 0;
        public bool IsAllBackItem = false;
        public bool isExistBackItem = false;
        public bool IsModelCall = false;
    }
}
