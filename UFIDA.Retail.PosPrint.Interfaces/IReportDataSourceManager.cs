/*
 * A single lookup from a data-source name to its data source.
 */
namespace UFIDA.Retail.PosPrint.Interfaces
{
    /// <summary>
    /// 按名称提供模板所用的数据源
    /// </summary>
    public interface IReportDataSourceManager
    {
        IReportDataSource GetDataSourceByName(string dataSourceName);
    }
}
