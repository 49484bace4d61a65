/*
 * Holds five strings that travel together for a presale return: the presale receipt's ID and code,
 * the virtual gathering code, and the codes of that gathering's return and of the real refund.
 * Each is a plain field behind a get/set property with no checks.
 */
namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 用于传递预售退货虚拟收款和真实收款数据的类
    /// </summary>
    public class VirtualPresellBackData
    {
        /// <summary>
        /// 预售小票ID
        /// </summary>
        private string strRetailVouchID;
        /// <summary>
        /// Every field starts null and accepts any value, including null or empty, so readers must
        /// handle codes that were never set.
        /// </summary>
        public string RetailVouchID
        {
            get { return strRetailVouchID; }
            set { strRetailVouchID = value; }
        }
        /// <summary>
        /// 预售小票编码
        /// </summary>
        private string strRetailVouchCode;
        public string RetailVouchCode
        {
            get { return strRetailVouchCode; }
            set { strRetailVouchCode = value; }
        }
        /// <summary>
        /// 预售收款（虚拟收款）编码
        /// </summary>
        private string strVirtualGatheringCode;
        public string VirtualGatheringCode
        {
            get { return strVirtualGatheringCode; }
            set { strVirtualGatheringCode = value; }
        }
        /// <summary>
        /// 虚拟收款退货编码
        /// </summary>
        private string strVirtualGatheringBackCode;
        public string VirtualGatheringBackCode
        {
            get { return strVirtualGatheringBackCode; }
            set { strVirtualGatheringBackCode = value; }
        }
        /// <summary>
        /// 真实收款退款编码
        /// </summary>
        private string strRealGatheringBackCode;
        public string RealGatheringBackCode
        {
            get { return strRealGatheringBackCode; }
            set { strRealGatheringBackCode = value; }
        }
    }
}
