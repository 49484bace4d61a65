/*
 * Declares a two-value recharge-kind enumeration and a struct that carries a payment code, a phone
 * number, prior amounts and a memo.
 */
namespace UFIDA.Retail.GatheringReceipt
{
    public enum OperateType
    {
        SingleRecharge, //充值
        MultiRecharge,     //账户充值
    }

    public struct YLCashCode
    {
        public string cashCode;  //付款码
        public string mobilePhone; //手机号
        public double topGatheringMoney;  //上笔收款金额
        public double beforeMoney; //查询之前的金额
        public double beforeDisMoney; //查询之前的优惠金额
        public string memo;//备注
    }
}
