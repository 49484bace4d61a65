/*
 * Holds the data for one card recharge as a plain mutable object: the card code and balance, the
 * recharge, discount and settlement amounts, the points given, the seller and POS machine, gift
 * items and a retail voucher detail ID. Each property only reads or writes its own private field,
 * with no checks, conversion or link to the other fields. Callers therefore read back exactly what
 * they set. Decimal fields start at zero, bool fields at false and string fields at null until
 * assigned.
 */
namespace UFIDA.Retail.GatheringReceipt.Modle
{
    /// <summary>
    /// 卡充值信息
    /// </summary>
    public class CardRechargeInfo
    {
        /// <summary>
        /// Every field below is exposed through exactly one property whose name may differ from the
        /// field name, so check the getter before renaming either.
        /// </summary>
        private string itemID;
        private string cardcode;
        private decimal cardblanace;
        /// <summary>
        /// Read and written through RechargeAmount.
        /// </summary>
        private decimal rechargeMoney;
        /// <summary>
        /// Backs SettlementAmount, not Blanace; the card balance itself is kept in cardblanace.
        /// </summary>
        private decimal balanceMoney;
        private decimal rechargeDisMoney;
        /// <summary>
        /// Backs the SetGivePoint property and is the only field here that starts with a capital
        /// letter.
        /// </summary>
        private decimal GivePoint;
        private bool isSell;
        private string posID;
        private string posName;
        private string memo;
        /// <summary>
        /// Both gift fields hold one string each, not a collection, so any splitting into separate
        /// IDs or names is left to the caller.
        /// </summary>
        private string largessItemIDs;
        private string largessItemNames;
        private string employeeID;
        private string employeeName;
        /// <summary>
        /// Backs RetailVouchDetailID; the field and property differ only in letter case.
        /// </summary>
        private string retailVouchDetailid;
        private bool isSN;

        /// <summary>
        /// 零售单明细ID
        /// </summary>
        public string RetailVouchDetailID
        {
            get { return retailVouchDetailid; }
            set { retailVouchDetailid = value; }
        }
        /// <summary>
        /// 员工名称
        /// </summary>
        public string EmployeeName
        {
            get { return employeeName; }
            set { employeeName = value; }
        }
        /// <summary>
        /// 员工ID
        /// </summary>
        public string EmployeeID
        {
            get { return employeeID; }
            set { employeeID = value; }
        }
        /// <summary>
        /// 赠送品名称列表
        /// </summary>
        public string LargessItemNames
        {
            get { return largessItemNames; }
            set { largessItemNames = value; }
        }
        /// <summary>
        /// 赠送品ID列表
        /// </summary>
        public string LargessItemIDs
        {
            get { return largessItemIDs; }
            set { largessItemIDs = value; }
        }
        /// <summary>
        /// 备注
        /// </summary>
        public string Memo
        {
            get { return memo; }
            set { memo = value; }
        }

        /// <summary>
        /// 充值的金额单品ID
        /// </summary>
        public string ItemID
        {
            get { return itemID; }
            set { itemID = value; }
        }
        /// <summary>
        /// 卡号
        /// </summary>
        public string CardCode
        {
            get { return cardcode; }
            set { cardcode = value; }
        }
        /// <summary>
        /// 卡余额
        /// </summary>
        public decimal Blanace
        {
            // Reads and writes cardblanace, which is separate from the settlement value kept in
            // balanceMoney.
            get { return cardblanace; }
            set { cardblanace = value; }
        }
        /// <summary>
        /// 充值金额
        /// </summary>
        public decimal RechargeAmount
        {
            get { return rechargeMoney; }
            set { rechargeMoney = value; }
        }
        /// <summary>
        /// 充值折扣金额
        /// </summary>
        public decimal RechargeDisMoney
        {
            get { return rechargeDisMoney; }
            set { rechargeDisMoney = value; }
        }
        /// <summary>
        /// 结算金额
        /// </summary>
        public decimal SettlementAmount
        {
            // Returns balanceMoney, so a value set here never changes Blanace.
            get { return balanceMoney; }
            set { balanceMoney = value; }
        }
        /// <summary>
        /// 赠送的积分
        /// </summary>
        public decimal SetGivePoint
        {
            // Despite the name this is an ordinary read-write property: the getter returns the
            // same GivePoint value that the setter stores.
            get { return GivePoint; }
            set { GivePoint = value; }
        }
        /// <summary>
        /// 是否是销售卡
        /// </summary>
        public bool IsSell
        {
            get { return isSell; }
            set { isSell = value; }
        }
        /// <summary>
        /// 机器ID
        /// </summary>
        public string PosID
        {
            get { return posID; }
            set { posID = value; }
        }
        /// <summary>
        /// 机器名称
        /// </summary>
        public string PosName
        {
            get { return posName; }
            set { posName = value; }
        }
        /// <summary>
        /// 是否开启序列号
        /// </summary>
        public bool IsSN
        {
            get { return isSN; }
            set { isSN = value; }
        }
    }
}
