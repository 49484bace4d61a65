/*
 * Declares an empty sealed class with only a parameterless constructor and no members.
 */
using System.Drawing.Printing;
using System.Windows.Forms;
using System.Xml.XPath;
using UFIDA.Retail;
using SourceGrid2;
using SourceGrid2.Cells.Real;


namespace UFIDA.Retail.Components
{
    public sealed class ReportGridOld
    {
        public ReportGridOld()
        {
        }
    }
}
