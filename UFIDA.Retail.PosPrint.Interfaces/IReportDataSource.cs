/*
 * A named data source with a display text and its tables; GetTable looks one table up by name.
 */
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Interfaces
{
    /// <summary>
    /// 报表数据源：一组数据表
    /// </summary>
    public interface IReportDataSource
    {
        string Name { get; set; }

        string Text { get; set; }

        List<IReportDataSourceTable> Tables { get; set; }

        IReportDataSourceTable GetTable(string tableName);
    }
}
