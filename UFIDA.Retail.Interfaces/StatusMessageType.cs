namespace UFIDA.Retail.Interfaces
{
    /// <summary>
    /// 状态栏消息类型（值即状态栏图标的序号）
    /// </summary>
    public enum StatusMessageType
    {
        Information = 0,
        Warning = 1,
        Error = 2
    }
}
