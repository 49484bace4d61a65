using System.Collections;

namespace UFIDA.Retail.NPos
{
    /// <summary>
    /// 钱箱驱动：DeviceConfig.xml 中启用的 cashDrawer 项所指的类型（DeviceManager.getCashDrawer）。
    /// </summary>
    public interface ICashDrawerControl
    {
        /// <summary>打开钱箱</summary>
        void openDrawer();
    }

    /// <summary>
    /// 客显驱动：DeviceConfig.xml 中启用的 lineDisplay 项所指的类型（DeviceManager.getLineDisplay）。
    /// </summary>
    public interface ILineDisplayControl
    {
    }

    /// <summary>
    /// 能按内容格式显示的客显（DeviceManager.getLineDisplayExt）。
    /// </summary>
    public interface ILineDisplayControlExt : ILineDisplayControl
    {
        /// <summary>
        /// 显示一组内容（如 ItemName、Price、Quantity、TotalAmount，或 Amount、OwnAmount、EffectMoney）；
        /// data 为 null 时清屏。state：0 聚焦，1 失去焦点，2 退出。
        /// </summary>
        void DisplayFormatedText(Hashtable data, int state);
    }
}
