using System.Collections.ObjectModel;

namespace UFIDA.Retail.Report
{
    /// <summary>
    /// One column of a report: its data column, caption and display format.
    /// </summary>
    public class ReportField
    {
        public string MappingName { get; set; }

        public string Caption { get; set; }

        public string Format { get; set; }
    }

    /// <summary>
    /// The columns of a report, in display order.
    /// </summary>
    public class ReportFieldCollection : Collection<ReportField>
    {
    }
}
