namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 接口定义：IAutoResize 可调节大小对象的接口
    /// </summary>
    public interface IAutoResize
    {
        /// <summary>
        /// Called so the object can recompute its own size and layout.
        /// </summary>
        void ResizeSelf();
    }
}
