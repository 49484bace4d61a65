/*
 * Label with double buffering switched on in its constructor, otherwise an ordinary Label.
 */
using System.Windows.Forms;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 收款界面上显示金额与说明的标签（金额随输入频繁刷新，双缓冲避免闪烁）
    /// </summary>
    public class UControlLable : Label
    {
        public UControlLable()
        {
            this.DoubleBuffered = true;
        }
    }
}
