using UFIDA.Retail.Discount;


namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 单据需实现的接口
    /// </summary>
    public interface IRetailReceipt
    {
        /// <summary>
        /// 商品数据对象
        /// </summary>
        ItemData ItemData
        {
            get;
            set;
        }

        /// <summary>
        /// 商品数据对象
        /// </summary>
        ModelItem ModelItem
        {
            get;
            set;
        }

        /// <summary>
        /// 零售单据窗口
        /// </summary>
        FormRetail FormRetail
        {
            get;
            set;
        }
    }
}
