namespace UFIDA.Retail.Interfaces
{
    /// <summary>
    /// 可以关闭 F1 帮助链接的窗口
    /// </summary>
    public interface IHelpWindow
    {
        bool ShowHelp { get; }
    }
}
