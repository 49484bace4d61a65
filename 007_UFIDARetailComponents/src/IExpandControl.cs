namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 接口定义：可随其他查询条件启用、停用的查询条件控件（报表查询对象的联动）
    /// </summary>
    public interface IExpandControl
    {
        string ControlValue { get; set; }
        /// <summary>
        /// 启用或停用输入
        /// </summary>
        void Enable(bool enable);
    }
}
