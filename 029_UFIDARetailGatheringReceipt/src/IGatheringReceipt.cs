namespace UFIDA.Retail.GatheringReceipt
{
    //收款模块外部接口
    public interface IGatheringReceipt
    {
        //Form 付款窗体
        FormPay FormPay { get; set; }
        //单据类型-- '正式销售单','试销单','销货退回单','试销退回单','退货单'
        string ReceiptType { get; set; }
        //付款流程类型-- '销售单','欠款单','欠款换货单','预收款单'
        string GathType { get; set; }
    }
}
