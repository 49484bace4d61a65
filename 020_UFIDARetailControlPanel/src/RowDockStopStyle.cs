namespace UFIDA.Retail.ControlPanel
{
    /// <summary>
    /// 一致性停靠样式
    /// </summary>
    public enum RowDockStopStyle
    {
        /// <summary>
        /// 中间
        /// </summary>
        Middle=0,
        /// <summary>
        /// 上
        /// </summary>
        Top=1,
        /// <summary>
        /// 底部
        /// </summary>
        Bottom=2
    }
}
