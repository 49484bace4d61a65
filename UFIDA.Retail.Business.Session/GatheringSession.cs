/*
 * Holds everything needed to save one gathering voucher, so the whole object can be
 * binary-serialized into a VouchSession row and read back to finish an interrupted save. No field
 * is marked NonSerialized, so all of them travel in the session text and must hold serializable
 * values, including the DataTables, DataSets, the savingCards Hashtable and sellBill. billDate is
 * taken when the object is created and keeps that time through a restore. onLineDataSet starts as
 * an empty DataSet, so GatheringSessionAgent.UpdateOweRelations gets a non-null set even when
 * nothing was added to it.
 */
using System;
using System.Collections;
using System.Data;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Discount;

namespace UFIDA.Retail.Business.Session
{
    /// <summary>
    /// 收款单的保存数据（收款界面填写，GatheringDataHelper 保存）
    /// </summary>
    [Serializable]
    public class GatheringSession : ISerializableData
    {
        /// <summary>零售单ID</summary>
        public string retailVouchID = "";
        /// <summary>零售单号</summary>
        public string retailVouchNo = "";
        /// <summary>收款单ID（保存后取得）</summary>
        public string gatheringVouchID = "";
        /// <summary>收款单号（保存后取得）</summary>
        public string gatheringVouchNo = "";
        /// <summary>单据日期</summary>
        public DateTime billDate = DateTime.Now;
        /// <summary>收款方式明细（结算方式、金额……）</summary>
        public DataTable dtGridView;
        /// <summary>礼券明细</summary>
        public DataTable dtGiftToken;
        /// <summary>保存的收款单（Main/Detail）</summary>
        public DataSet billData;
        /// <summary>保存后取出的单据（RetailVouch、RetailVouchDetail、GatheringVouch……）</summary>
        public DataSet bulkDataSet;
        /// <summary>上传在线的交易数据</summary>
        public DataSet onLineDataSet = new DataSet();
        /// <summary>挂账客户</summary>
        public OweCustomer oweCustomer;
        /// <summary>收款（“收”）或退款（“退”）</summary>
        public string payString = "";
        /// <summary>单据类型名称</summary>
        public string receiptType = "";
        /// <summary>引用的零售单参照名</summary>
        public string refRetailVouchRefName = "";
        /// <summary>备注</summary>
        public string commentText = "";
        /// <summary>现金结算方式ID（找零用）</summary>
        public string cashSettleID = "";
        /// <summary>储值卡（卡号 → 卡的使用明细表）</summary>
        public Hashtable savingCards;
        /// <summary>储值卡收款行的收款单明细ID</summary>
        public string GatheringDetailID = "";
        /// <summary>零售单序列号</summary>
        public string retailSerialNoXml = "";
        /// <summary>收款单序列号</summary>
        public string gatheringSerialNoXml = "";
        /// <summary>折扣卡号码</summary>
        public string DiscountCardCode = "";
        /// <summary>折扣卡卡号</summary>
        public string DiscountCardNo = "";
        /// <summary>预订单状态</summary>
        public int PresellBillState = 0;
        /// <summary>预订类型</summary>
        public int PresellType = 0;
        /// <summary>实收金额</summary>
        public double RealMoney = 0;
        /// <summary>找零金额</summary>
        public double EffectMoney = 0;
        /// <summary>收款金额</summary>
        public double GatheringMoney = 0;
        /// <summary>实收合计</summary>
        public double TotalRealMoney = 0;
        /// <summary>挂账合计</summary>
        public double TotalOweMoney = 0;
        /// <summary>是否离线</summary>
        public int iOffLine = 0;
        /// <summary>是否计算会员积分</summary>
        public int iOfflinePointed = 0;
        /// <summary>
        /// Plain flags with false defaults; a restored session carries whatever values were set
        /// before it was serialized.
        /// </summary>
        public bool IsAllBackItem = false;
        public bool isExistBackItem = false;
        public bool IsModelCall = false;
        public bool isECOrder = false;
        public bool isSavingCardMath = false;
        public bool isForOtherStore = false;
        /// <summary>虚拟预订退回</summary>
        public bool isVirtualPresellBack = false;
        /// <summary>
        /// These start as empty strings rather than null, so unless code assigns null they can be
        /// read from a restored session without a null check.
        /// </summary>
        public string virtualRetailVouchID = "";
        public string virtualRetailVouchCode = "";
        public string virtualGatheringBackCode = "";
        /// <summary>修复时已完成的步骤</summary>
        public int step1 = 0;
        /// <summary>
        /// step1, documented as the steps finished during repair, and step2 both start at 0 and are
        /// kept in the session text along with the other fields.
        /// </summary>
        public int step2 = 0;
        /// <summary>零售单</summary>
        public MDLSellBill sellBill;
    }
}
