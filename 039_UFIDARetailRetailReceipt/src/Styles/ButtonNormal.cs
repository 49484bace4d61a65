using UFIDA.Retail.NewComponents;

namespace UFIDA.Retail.RetailReceipt.Styles
{
    /// <summary>
    /// 普通按钮：输入框旁的功能按钮（折扣方式、演示按钮），外观与屏幕键盘按钮相同。
    /// </summary>
    public class ButtonNormal : KeyboardButton
    {
    }
}
