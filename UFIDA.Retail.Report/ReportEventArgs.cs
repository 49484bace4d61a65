using System;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using Infragistics.Win.UltraWinGrid;

namespace UFIDA.Retail.Report
{
    /// <summary>
    /// The argument of a report hook (a method named in a report template, called with the report
    /// window as sender): the query controls by name or index, the data the query returned, the
    /// report's fields and grid, the hook's own template node.
    /// </summary>
    public class ReportEventArgs : EventArgs
    {
        public Control.ControlCollection QueryControls { get; set; }

        public DataSet DataSource { get; set; }

        public ReportFieldCollection ReportFields { get; set; }

        public UltraGrid Grid { get; set; }

        public XmlNode ConfigNode { get; set; }

        public int CurrentRowInex { get; set; }

        public object SourceArgs { get; set; }
    }
}
