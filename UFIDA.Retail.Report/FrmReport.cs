using System.Windows.Forms;

namespace UFIDA.Retail.Report
{
    /// <summary>
    /// The report window; the hooks read the template it shows.
    /// </summary>
    public class FrmReport : Form
    {
        public string TemplateID { get; set; }
    }
}
