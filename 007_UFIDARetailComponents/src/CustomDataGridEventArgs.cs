namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 网格事件参数（CustomDataGridEventHandler）
    /// </summary>
    public class CustomDataGridEventArgs : System.EventArgs
    {
    }
}
