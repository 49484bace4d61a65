namespace UFIDA.Retail.BankPosInterface
{
    /// <summary>
    /// 银联刷卡信息：调用前填交易类型、金额（退款时还有原交易的凭证号或日期与参考号），
    /// 终端应答后带回卡号、银行、凭证号、参考号、交易日期；失败时 Message 是终端的提示。
    /// </summary>
    public class BankPosInfo
    {
        /// <summary>交易类型：00 消费，01 当天撤销（凭证号），02 退货（交易日期与参考号）</summary>
        public string BankPosType { get; set; } = string.Empty;
        /// <summary>结算通道：00 客户通，16 银联商务扫码</summary>
        public string Settling { get; set; } = string.Empty;
        /// <summary>交易金额</summary>
        public decimal TradeMoney { get; set; }
        /// <summary>交易日期</summary>
        public string TradeDate { get; set; } = string.Empty;
        /// <summary>凭证号（6位）</summary>
        public string VoucherCode { get; set; } = string.Empty;
        /// <summary>参考号（12位）</summary>
        public string ReferenceCode { get; set; } = string.Empty;
        /// <summary>卡号</summary>
        public string CreditCode { get; set; } = string.Empty;
        /// <summary>发卡银行</summary>
        public string BankName { get; set; } = string.Empty;
        /// <summary>终端的提示</summary>
        public string Message { get; set; } = string.Empty;
    }

    /// <summary>畅捷支付信息：ChanTransType 交易类型（02 消费），ChanPayType 支付方式（见 ChanPayType）</summary>
    public class ChanPosInfo : BankPosInfo
    {
        public string ChanTransType { get; set; } = string.Empty;
        public string ChanPayType { get; set; } = string.Empty;
    }

    /// <summary>杉德支付信息：SandTransType 交易类型（30 消费，40 撤单，50 退货），TradeCode 交易单号</summary>
    public class SandPosInfo : BankPosInfo
    {
        public string SandTransType { get; set; } = string.Empty;
        public string TradeCode { get; set; } = string.Empty;
    }
}
