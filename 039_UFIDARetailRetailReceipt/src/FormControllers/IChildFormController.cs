namespace UFIDA.Retail.RetailReceipt.FormControllers
{
    /// <summary>
    /// 子窗体控制器的标记接口。
    /// </summary>
    public interface IChildFormController
    {
    }
}
