/*
 * Groups string codes for menu categories as compile-time constants, one per category name; the
 * codes are used only as given here.
 */
namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 这里定义选择菜单的分类
    /// </summary>
    public class Constants
    {
        /// <summary>
        /// The constructor does nothing, since every member is a constant read through the type.
        /// </summary>
        public Constants()
        { }

        public const string 公共 = "N6";
        public const string 销售 = "N1";
        public const string 调拨 = "N4";
        public const string 盘点 = "N5";
        public const string 打印 = "N2";
        public const string 抹零 = "N7";
        public const string VIP管理 = "N8";
        public const string 数据交换 = "N9";
        public const string 业务启用 = "N10";
    }
}
