/*
 * Holds the data for one retail sale bill in two serializable classes that only store values and
 * contain no logic. MDLSellBill has public string fields that take the GUIDs and numbers of the
 * saved retail bill and its receipt, plus their 拆零 counterparts, and an error text. Its private
 * fields sit behind properties and hold flags, totals, presell shipment dates, member details and
 * credit-sale details. VirtualPresellBackData groups the identifiers of an original presell and of
 * its virtual and real refunds. An MDLSellBill points to one through virtualPresellBackData, which
 * stays null until a caller assigns it.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Business.Common;


namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// [Serializable] lets the runtime serialize all six private string fields. Unlike
    /// MDLSellBill's string fields, these start as null rather than empty, so any code never
    /// assigned reads back as null and must be checked before use.
    /// </summary>
    [Serializable()]
    public class VirtualPresellBackData
    {
        #region 成员变量

        /// <summary>
        /// 原预售的收款单GUID
        /// </summary>
        private string strGatheringVouchID = null;
        /// <summary>
        /// 原预售的零售单GUID
        /// </summary>
        private string strRetailVouchID = null;

        /// <summary>
        /// 原预售的零售单号
        /// </summary>
        private string strRetailVouchCode = null;

        /// <summary>
        /// 原预售的虚拟收款单
        /// </summary>
        private string strVirtualGatheringCode = null;

        /// <summary>
        /// 虚拟退款的零售单号
        /// </summary>
        private string strVirtualGatheringBackCode = null;

        /// <summary>
        /// 真实退款单号
        /// </summary>
        private string strRealGatheringBackCode = null;
        #endregion

        #region 属性
        /// <summary>
        /// 原预售的收款单GUID
        /// </summary>
        public string GatheringVouchID
        {
            // A plain pass-through with no validation, so any string, including null or empty, is
            // stored as given.
            get { return strGatheringVouchID; }
            set { strGatheringVouchID = value; }
        }


        /// <summary>
        /// 原预售的零售单GUID
        /// </summary>
        public string RetailVouchID
        {
            get { return strRetailVouchID; }
            set { strRetailVouchID = value; }
        }

        /// <summary>
        /// 原预售的零售单号
        /// </summary>
        public string RetailVouchCode
        {
            get { return strRetailVouchCode; }
            set { strRetailVouchCode = value; }
        }


        /// <summary>
        /// 原预售的虚拟收款单
        /// </summary>
        public string VirtualGatheringCode
        {
            get { return strVirtualGatheringCode; }
            set { strVirtualGatheringCode = value; }
        }

        /// <summary>
        /// 虚拟退款的零售单号
        /// </summary>
        public string VirtualGatheringBackCode
        {
            get { return strVirtualGatheringBackCode; }
            set { strVirtualGatheringBackCode = value; }
        }

        /// <summary>
        /// 真实退款单号
        /// </summary>
        public string RealGatheringBackCode
        {
            get { return strRealGatheringBackCode; }
            set { strRealGatheringBackCode = value; }
        }
        #endregion
    }

    /// <summary>
    /// Serialization of this class works through its fields, so it includes the
    /// virtualPresellBackData reference. That is why VirtualPresellBackData carries the same
    /// attribute. The oweCustomer reference is part of the serialized state too.
    /// </summary>
    [Serializable()]
    public class MDLSellBill
    {
        #region 成员变量
        /// <summary>
        /// 保存返回的零售单GUID
        /// </summary>
        public string fchrRetailVouchID = "";

        /// <summary>
        /// 保存返回的零售收款单GUID
        /// </summary>
        public string fchrGatheringVouchID = "";

        /// <summary>
        /// 收款单编号
        /// </summary>
        public string fchrGathCode = "";

        /// <summary>
        /// 零售单编号
        /// </summary>
        public string fchrCode = "";

        /// <summary>
        /// 拆零结果返回的零售单ID
        /// </summary>
        public string fchrBreakRetailVouchID = "";

        /// <summary>
        /// 拆零结果返回的零售收款单ID
        /// </summary>
        public string fchrBreakGatheringVouchID = "";

        /// <summary>
        /// 拆零后收款单编号
        /// </summary>
        public string fchrBreakGathCode = "";

        /// <summary>
        /// 拆零后零售单编号
        /// </summary>
        public string fchrBreakCode = "";

        /// <summary>
        /// 存储错误描述
        /// </summary>
        public string ErrDesc = "";

        /// <summary>
        /// 不需要计算会员积分
        /// </summary>
        private bool noNeedToComputeVipPoint = false;

        /// <summary>
        /// 虚拟退款
        /// </summary>
        public VirtualPresellBackData virtualPresellBackData = null;

        /// <summary>
        /// 虚拟退款
        /// </summary>
        private bool isVirtualPresellBack = false;

        /// <summary>
        /// 单据日期
        /// </summary>
        private System.DateTime billDate = Tools.CreateBillDate();

        /// <summary>
        /// 全退商品
        /// </summary>
        private bool isAllBackItem = false;

        /// <summary>
        /// 含有退货商品
        /// </summary>
        private bool isExistBackItem = false;

        /// <summary>
        /// 单据状态（预售单）
        /// </summary>
        private int fintPresellState = 0;

        /// <summary>
        /// 合计金额（零售）
        /// </summary>
        private double factSellMoneyTotal = 0;

        /// <summary>
        /// 预计发货日期
        /// </summary>
        private string fdtmPlanShipmentDate = "";

        /// <summary>
        /// 实际发货日期
        /// </summary>
        private string fdtmShipmentDate = "";

        /// <summary>
        /// 零售收款合计
        /// </summary>
        private double flotGatheringMoney = 0;

        /// <summary>
        /// 含有赠送券商品
        /// </summary>
        private bool fbitIsExistGiftTokeyItem = false;

        /// <summary>
        /// 含有售卡售券商品
        /// </summary>
        private bool fbitIsExistCardCordItem = false;

        /// <summary>
        /// 会员ID
        /// </summary>
        private string strVipConsumerID = "";

        /// <summary>
        /// 欠款商品销售参照发票类型ID
        /// </summary>
        private string strReferSaleTypeID = "";

        /// <summary>
        /// 欠款商品销售参照发票类型Code
        /// </summary>
        private string strReferSaleTypeCode = "";

        /// <summary>
        /// 单据是否为他店货品
        /// </summary>
        private bool isOtherStore = false;

        /// <summary>
        /// 全部欠款商品
        /// </summary>
        private bool isAllOweSale = false;

        /// <summary>
        /// 电商支付方式
        /// </summary>
        private string ecGatheringMode = "0";

        /// <summary>
        /// 是否电商单
        /// </summary>
        private bool isECOrder = false;

        /// <summary>
        /// Credit-customer details. They stay null until the OweCustomer property is set, so
        /// readers must check for null.
        /// </summary>
        private OweCustomer oweCustomer = null;
        /// <summary>
        /// Backing field for IsChangeNo. It is false by default and nothing in this class reads it.
        /// </summary>
        private bool isChangeNo = false;

        #endregion

        #region 属性

        /// <summary>
        /// 不需要计算会员积分
        /// </summary>
        public bool NoNeedToComputeVipPoint
        {
            // Only stores the flag. Nothing in this class acts on it, so any effect depends on
            // callers checking NoNeedToComputeVipPoint.
            get { return noNeedToComputeVipPoint; }
            set { noNeedToComputeVipPoint = value; }
        }

        /// <summary>
        /// Marks the bill as a virtual presell refund. This flag and virtualPresellBackData are
        /// independent fields, so setting one neither fills nor clears the other.
        /// </summary>
        public bool IsVirtualPresellBack
        {
            get
            {
                return isVirtualPresellBack;
            }
            set
            {
                isVirtualPresellBack = value;
            }
        }

        public System.DateTime BillDate
        {
            // The default comes from Tools.CreateBillDate(), which the field initializer calls
            // once at construction. Later reads return that same value unless this setter replaces
            // it.
            get { return billDate; }
            set { billDate = value; }
        }

        /// <summary>
        /// 单据是否全部为退货商品
        /// </summary>
        public bool IsAllBackItem
        {
            get
            {
                // IsAllBackItem and IsExistBackItem are separate flags, and nothing here keeps
                // them consistent. For example, all-back can be true while exist-back is false, so
                // callers must set both.
                return isAllBackItem;
            }
            set
            {
                isAllBackItem = value;
            }
        }

        /// <summary>
        /// 单据是否含有退货单
        /// </summary>
        public bool IsExistBackItem
        {
            get
            {
                return isExistBackItem;
            }
            set
            {
                isExistBackItem = value;
            }
        }

        /// <summary>
        /// 单据状态（预售单）
        /// </summary>
        public int PresellBillState
        {
            get
            {
                // The presell state defaults to 0. The meaning of each value is decided by
                // callers, since this class stores the int unchecked.
                return fintPresellState;
            }
            set
            {
                fintPresellState = value;
            }
        }

        /// <summary>
        /// 预计发货日期（预售单）
        /// </summary>
        public string PlanShipmentDate
        {
            get
            {
                // Both shipment dates are kept as strings, not DateTime, and default to empty. No
                // parsing or format check happens here, so an invalid date is only caught where it
                // is consumed.
                return fdtmPlanShipmentDate;
            }
            set
            {
                fdtmPlanShipmentDate = value;
            }
        }

        /// <summary>
        /// 实际发货日期（预售单）
        /// </summary>
        public string ShipmentDate
        {
            get
            {
                return fdtmShipmentDate;
            }
            set
            {
                fdtmShipmentDate = value;
            }
        }

        /// <summary>
        /// 合计金额（零售）
        /// </summary>
        public double FactSellMoneyTotal
        {
            // Money is held as double, so binary floating-point rounding applies. For example,
            // summing 0.1 and 0.2 gives 0.30000000000000004, so comparisons against exact amounts
            // need rounding or a tolerance.
            get { return factSellMoneyTotal; }
            set { factSellMoneyTotal = value; }
        }

        /// <summary>
        /// 零售收款合计
        /// </summary>
        public double GatheringMoney
        {
            // Stored separately from FactSellMoneyTotal. The class never compares the two, so a
            // receipt total that differs from the sale total is not detected here.
            get { return flotGatheringMoney; }
            set { flotGatheringMoney = value; }
        }
        /// <summary>
        /// 是否含有赠送券商品
        /// </summary>
        public bool IsExistGiftTokeyItem
        {
            // Gift-token and card/coupon item flags default to false and are set by callers while
            // they scan the bill's items.
            get { return fbitIsExistGiftTokeyItem; }
            set { fbitIsExistGiftTokeyItem = value; }
        }

        /// <summary>
        /// 是否含有售卡售券商品
        /// </summary>
        public bool IsExistCardCordItem
        {
            get { return fbitIsExistCardCordItem; }
            set { fbitIsExistCardCordItem = value; }
        }

        /// <summary>
        /// 单据是否为他店货品
        /// </summary>
        public bool IsOtherStore
        {
            // Defaults to false, so a bill counts as this store's goods unless a caller sets it.
            get { return isOtherStore; }
            set { isOtherStore = value; }
        }

        /// <summary>
        /// 全部欠款商品
        /// </summary>
        public bool IsAllOweSale
        {
            get { return isAllOweSale; }
            set { isAllOweSale = true; }
        }

        /// <summary>
        /// 会员ID
        /// </summary>
        public string VipConsumerID
        {
            // Defaults to the empty string, not null, so a bill with no member reads as "".
            get { return strVipConsumerID; }
            set { strVipConsumerID = value; }
        }

        /// <summary>
        /// 欠款信息
        /// </summary>
        public OweCustomer OweCustomer
        {
            // Returns null until assigned, even for a bill marked as all credit sale.
            get { return oweCustomer; }
            set { oweCustomer = value; }
        }

        /// <summary>
        /// 欠款商品销售参照发票类型ID
        /// </summary>
        public string ReferSaleTypeID
        {
            // The credit-sale reference ID and code are independent strings defaulting to empty.
            // Nothing pairs them, so a caller that changes one must change the other.
            get { return strReferSaleTypeID; }
            set { strReferSaleTypeID = value; }
        }

        /// <summary>
        /// 欠款商品销售参照发票类型Code
        /// </summary>
        public string ReferSaleTypeCode
        {
            get { return strReferSaleTypeCode; }
            set { strReferSaleTypeCode = value; }
        }

        /// <summary>
        /// 电商支付方式
        /// </summary>
        public string ECGatheringMode
        {
            // The payment mode defaults to the string "0" and is stored as free text, not an enum,
            // so no value is rejected.
            get { return ecGatheringMode; }
            set { ecGatheringMode = value; }
        }

        /// <summary>
        /// 是否电商单
        /// </summary>
        public bool IsECOrder
        {
            // Defaults to false. It is not tied to ECGatheringMode, which keeps its default
            // whether or not this is set.
            get { return isECOrder; }
            set { isECOrder = value; }
        }

        public bool IsChangeNo
        {
            // Pass-through accessor for isChangeNo. The value only matters where callers read it.
            get { return isChangeNo; }
            set { isChangeNo = value; }
        }

        #endregion

    }

}
