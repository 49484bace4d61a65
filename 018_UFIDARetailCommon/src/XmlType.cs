namespace UFIDA.Retail.Common
{
    /// <summary>Kind of a screen template, by its folder and name (see XmlMerggingHelper).</summary>
    public enum XmlType
    {
        None,
        DataSource,
        Refer,
        Receipt,
        RetailReceipt,
        RetailReceiptInfo,
        Archives,
        Report
    }
}
