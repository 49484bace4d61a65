// Stand-in for the ERP back system's voucher posting (NC): no ERP is reachable here, so every
// posting is refused with a message and the voucher is not saved through this path.
namespace UFIDA.Retail.Commerce
{
    /// <summary>
    /// 单据过账到 ERP 后台（NC 直营店的其他出入库单）
    /// </summary>
    public class Commerce
    {
        /// <summary>
        /// 过账：vouchXml 为 XmlHelper.GetXmlFromDataSet 的报文；成功时 vouchID 为单据ID，
        /// 失败时 errorText 为错误信息，vouchID 为带错误信息的报文或空
        /// </summary>
        public void SaveVouch(string vouchXml, ref string vouchID, ref string errorText)
        {
            vouchID = string.Empty;
            errorText = "无法连接ERP后台系统，单据未过账！";
        }
    }
}
