namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 接口定义：IFocusable 可获得焦点对象的接口
    /// </summary>
    public interface IFocusable
    {
        /// <summary>
        /// Called so the object takes input focus.
        /// </summary>
        void SetFocus();
    }
}
