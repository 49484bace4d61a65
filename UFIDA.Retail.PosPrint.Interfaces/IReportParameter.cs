/*
 * A template parameter: name, display text, data type name and current value.
 */
namespace UFIDA.Retail.PosPrint.Interfaces
{
    /// <summary>
    /// 模板参数
    /// </summary>
    public interface IReportParameter
    {
        string Name { get; set; }

        string Text { get; set; }

        string DataType { get; set; }

        object Value { get; set; }
    }
}
