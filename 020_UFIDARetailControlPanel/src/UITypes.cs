namespace UFIDA.Retail.ControlPanel
{
    /// <summary>
    /// Kinds of page a screen may belong to.
    /// </summary>
    internal enum UITypes
    {
        // 单据编辑页面
        Voucher,
        // 列表查询页面
        List,
        // 普通界面
        Normal,
        // 对话框
        Dialog,
        // 参照页面
        Cdxs
    }
}
