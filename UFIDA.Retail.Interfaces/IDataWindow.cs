namespace UFIDA.Retail.Interfaces
{
    /// <summary>
    /// 在主窗口页签中打开的业务窗口
    /// </summary>
    public interface IDataWindow
    {
        string Title { get; }

        string Description { get; }

        System.Drawing.Icon WindowIcon { get; }

        /// <summary>关闭前询问；返回 false 时窗口保持打开</summary>
        bool CanClose();
    }
}
