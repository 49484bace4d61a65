/*
 * A table in a data source: its columns, and GetSourceTable, which fetches its rows as a DataTable
 * through a parse context.
 */
using System.Collections.Generic;
using System.Data;

namespace UFIDA.Retail.PosPrint.Interfaces
{
    /// <summary>
    /// 数据源中的数据表：它的列和取数
    /// </summary>
    public interface IReportDataSourceTable
    {
        string Name { get; set; }

        string Text { get; set; }

        List<IReportDataSourceColumn> Columns { get; set; }

        DataTable GetSourceTable(IValueParseContext context);
    }
}
