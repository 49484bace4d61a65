namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 接口定义：IFormatable 可格式化对像的接口
    /// </summary>
    public interface IFormatable
    {
        /// <summary>
        /// Format string that the implementer applies to its displayed value.
        /// </summary>
        string Format{ get;set;}
    }
}
