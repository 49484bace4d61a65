namespace UFIDA.Retail.Interfaces
{
    /// <summary>
    /// 查询条件控件：查询窗口克隆时按 QueryValue 复制条件
    /// </summary>
    public interface IQueryControl
    {
        string QueryValue { get; set; }
    }
}
