/*
 * Defines three plain data holders: ReturnCardInfo for a refunded card, Cardinfo for a customer's
 * card details and ConsumeInfo for one consumption on a card. Each property only reads or writes
 * its own private field, with no validation or conversion. Money values are kept as strings in all
 * three classes, unlike the decimal amounts in CardRechargeInfo, so callers must parse them before
 * doing arithmetic. Only the memo starts as an empty string; every other string field starts as
 * null and every bool as false.
 */
namespace UFIDA.Retail.GatheringReceipt.Modle
{
    /// <summary>
    /// 退款卡信息类
    /// </summary>
    public class ReturnCardInfo 
    {
        /// <summary>
        /// Initialized to an empty string so Memo reads as empty rather than null on a new object;
        /// no other field in this file has an initializer.
        /// </summary>
        private string strMemo = "";
        private string _fchrItemID;          // 单品ID
        private string _fchrItemCode;        // 商品编码
        /// <summary>
        /// Kept as text, like the discount and the no-password limit, so a value such as "100.00"
        /// passes through unparsed.
        /// </summary>
        private string _floadAmount;         // 充值金额
        private string _floatDisAmount;      // 充值折扣
        private string _fchrSCID;            // 会员ID
        private string _fchrPassWord;        // 卡密码
        private bool _fbitSaled;             // 是否销售卡
        private bool _fbitSerialNo;          // 是否序列号管理
        private bool _fbitBandVip;           // 是否关联会员
        private bool _fbitBandUEL;        //    是否积分
        private string _noPasswordLimit;    // 充值和消费免卡密的额度
        //卡备注
        public string Memo
        {
            get { return strMemo; }
            set { strMemo = value; }
        }
        public string FchrItemID
        {
            get { return _fchrItemID; }
            set { _fchrItemID = value; }
        }

        public string FchrItemCode
        {
            get { return _fchrItemCode; }
            set { _fchrItemCode = value; }
        }

        /// <summary>
        /// Returns the exact string last stored; an empty or non-numeric value is not rejected
        /// here.
        /// </summary>
        public string FloadAmount
        {
            get { return _floadAmount; }
            set { _floadAmount = value; }
        }

        public string FloatDisAmount
        {
            get { return _floatDisAmount; }
            set { _floatDisAmount = value; }
        }

        public string FchrSCID
        {
            get { return _fchrSCID; }
            set { _fchrSCID = value; }
        }

        public string FchrPassWord
        {
            get { return _fchrPassWord; }
            set { _fchrPassWord = value; }
        }

        public bool FbitSaled
        {
            get { return _fbitSaled; }
            set { _fbitSaled = value; }
        }

        public bool FbitSerialNo
        {
           get{ return _fbitSerialNo;}
           set{_fbitSerialNo = value;}
        }

        public bool FbitBandVip
        {
            get { return _fbitBandVip; }
            set { _fbitBandVip = value; }
        }

        public bool FbitBandUEL
        {
            get { return _fbitBandUEL; }
            set { _fbitBandUEL = value; }
        }
        /// <summary>
        /// The property name differs from its field, but like the other pairs it only reads and
        /// writes _noPasswordLimit.
        /// </summary>
        public string FNoPasswordLimit
        {
            get { return _noPasswordLimit; }
            set { _noPasswordLimit = value; }
        }
    }

    /// <summary>
    /// 客户信息
    /// </summary>
    public class Cardinfo
    {
        private string cardcode;
        private string cardusername;
        private string carduserTeleNmb;
        /// <summary>
        /// Stored as a string, unlike the decimal balance in CardRechargeInfo, so comparing the two
        /// needs a conversion first.
        /// </summary>
        private string cardblanace;
        /// <summary>
        /// 余额
        /// </summary>
        public string Cardblanace
        {
            get { return cardblanace; }
            set { cardblanace = value; }
        }
        /// <summary>
        /// 卡号
        /// </summary>
        public string Cardcode
        {
            get { return cardcode; }
            set { cardcode = value; }
        }
        /// <summary>
        /// 姓名
        /// </summary>
        public string Cardusername
        {
            get { return cardusername; }
            set { cardusername = value; }
        }
        /// <summary>
        /// 电话
        /// </summary>
        public string CarduserTeleNmb
        {
            get { return carduserTeleNmb; }
            set { carduserTeleNmb = value; }
        }
    }
    /// <summary>
    /// 消费信息
    /// </summary>
    public class ConsumeInfo
    {
        private string _cardcode;
        /// <summary>
        /// Stored as text; a value such as "12.50" is returned as given, with no check that it is
        /// numeric or positive.
        /// </summary>
        private string _consumeMoney;

        /// <summary>
        /// 卡号
        /// </summary>
        public string Cardcode
        {
            get { return _cardcode; }
            set { _cardcode = value; }
        }
        /// <summary>
        /// 消费金额
        /// </summary>
        public string ConsumeMoney
        {
            get { return _consumeMoney; }
            set { _consumeMoney = value; }
        }
    }
}
