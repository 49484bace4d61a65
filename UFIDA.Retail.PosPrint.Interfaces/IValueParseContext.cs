/*
 * The state a formula evaluation carries: a connection string, the template, and the index of the
 * current data row.
 */
namespace UFIDA.Retail.PosPrint.Interfaces
{
    /// <summary>
    /// 公式解析的上下文：数据库连接、模板和当前数据行
    /// </summary>
    public interface IValueParseContext
    {
        string ConnectionString { get; set; }

        ITemplateDocument TemplateDocument { get; set; }

        int CurrentRowIndex { get; set; }
    }
}
