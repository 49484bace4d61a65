namespace UFIDA.Retail.Interfaces
{
    /// <summary>
    /// 打开前可以拒绝打开的窗口
    /// </summary>
    public interface ICheckableForm
    {
        bool CanOpen();
    }
}
