namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 打印模板：销售小票与退货小票各用的模板名（模板列表 TemplateList.xml 中的名称）
    /// </summary>
    public class MdlPrintTemplate
    {
        /// <summary>销售小票模板</summary>
        public string ItemReceiptTemplate { get; set; }

        /// <summary>退货小票模板</summary>
        public string BackItemReceiptTemplate { get; set; }
    }
}
