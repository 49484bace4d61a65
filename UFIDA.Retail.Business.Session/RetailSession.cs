/*
 * Snapshot of a combined sale-and-payment save that is binary-serialized into a VouchSession row.
 * detailData and sellBill are NonSerialized, so after a restore they are null. Only the tables,
 * the payment set and bulkDataSet remain to repeat the save. VouchSessionAgent.CheckSession uses
 * the first RetailVouch row of bulkDataSet to decide whether the save already happened.
 */
using System;
using System.Collections;
using System.Data;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Discount;

namespace UFIDA.Retail.Business.Session
{
    /// <summary>
    /// 零售单（销售与收款一起）的保存数据：收银界面填写，RetailDataHelper.SaveVouch 保存并在
    /// bulkDataSet 中返回写入的 RetailVouch、RetailVouchDetail、GatheringVouch、GatheringVouchDetail、ReceiptSavingCardNO。
    /// </summary>
    [Serializable]
    public class RetailSession : ISerializableData
    {
        /// <summary>零售单主表（RetailVouch 的列）</summary>
        public DataTable mainData;
        /// <summary>零售单明细（收银界面的商品行），记入会话时不保存</summary>
        [NonSerialized]
        public ItemData detailData;
        /// <summary>收款单（Main：GatheringVouch；Detail：GatheringVouchDetail）</summary>
        public DataSet billData;
        /// <summary>零售单信息</summary>
        [NonSerialized]
        public MDLSellBill sellBill;
        /// <summary>挂单ID</summary>
        public string DealSuspendID = "";
        public DataTable dtIngredient;
        public DataTable dtSerialNo;
        public DataTable dtGiftTokenNO;
        /// <summary>储值卡商品的卡号</summary>
        public DataTable dtSavingCardNO;
        public DataTable dtGiftToken;
        public OweCustomer oweCustomer;
        public string payString = "";
        /// <summary>付款用的储值卡（卡号 → 卡的使用明细表）</summary>
        public Hashtable savingCard;
        /// <summary>
        /// Totals here are decimal, while GatheringSession keeps its money fields as double.
        /// </summary>
        public decimal totalRealMoney = 0;
        public decimal totalOweMoney = 0;
        public int iOffLine = 0;
        /// <summary>写入的单据</summary>
        public DataSet bulkDataSet;
    }
}
