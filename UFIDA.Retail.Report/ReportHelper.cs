using System.Data;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.Report
{
    public static class ReportHelper
    {
        /// <summary>
        /// The table of column settings a report hook returns, as the grid helper builds it.
        /// </summary>
        public static DataTable CreateReportColumnsTable()
        {
            return UltraGridHelper.CreateReportColumnsTable();
        }
    }
}
