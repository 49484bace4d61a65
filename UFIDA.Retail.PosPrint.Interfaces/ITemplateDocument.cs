/*
 * Template-level lookups: parameters and data sources by name, table data by a combined source and
 * table name within a parse context, and a flag read through GetPrintLabel.
 */
using System.Collections.Generic;
using System.Data;

namespace UFIDA.Retail.PosPrint.Interfaces
{
    /// <summary>
    /// 打印模板：参数与数据源
    /// </summary>
    public interface ITemplateDocument
    {
        List<IReportParameter> Parameters { get; set; }

        IReportParameter GetParameter(string parameterName);

        IReportDataSource GetDataSource(string dataSourceName);

        /// <summary>按 [数据源.数据表] 取数据</summary>
        DataTable GetSourceTable(string sourceTable, IValueParseContext context);

        /// <summary>是否标签打印</summary>
        bool GetPrintLabel();
    }
}
