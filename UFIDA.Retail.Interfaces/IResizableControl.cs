namespace UFIDA.Retail.Interfaces
{
    /// <summary>
    /// 按模板占若干列的控件
    /// </summary>
    public interface IResizableControl
    {
        int ColSpan { get; set; }
    }
}
