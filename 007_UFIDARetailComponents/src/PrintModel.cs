/*
 * A plain settings holder for printing that groups the XSLT file, template file, print type,
 * source grid, host form and print width. The constructor sets nothing, so every value stays null
 * until it is assigned.
 */
using UFIDA.Retail.Common;
using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
    public class PrintModel
    {
        private string strXsltFile;
        private string strTemplateFile;
        private string strPrintType;
        /// <summary>
        /// Holds a reference to the grid, not a copy of its data.
        /// </summary>
        private ExUltraGrid ctlDataGrid;
        private System.Windows.Forms.Form frmPrintForm;
        private string strPrintWidth;

        public PrintModel()
        {
            
        }

        public string XsltFile
        {
            set
            {
                strXsltFile = value;
            }
            get
            {
                return strXsltFile;
            }

        }

        public string TemplateFile
        {
            set
            {
                strTemplateFile = value;
            }
            get
            {
                return strTemplateFile;
            }
        }

        public string PrintType
        {
            set
            {
                strPrintType = value;
            }
            get
            {
                return strPrintType;
            }
        }

        public ExUltraGrid DataGrid
        {
            set
            {
                ctlDataGrid = value;
            }
            get
            {
                return ctlDataGrid;
            }
        }

        public Form PrintForm
        {
            set
            {
                frmPrintForm = value;
            }
            get
            {
                return frmPrintForm;
            }
        }

        /// <summary>
        /// The width is kept as an unparsed string; no code here checks or converts it.
        /// </summary>
        public string PrintWidth
        {
            set
            {
                strPrintWidth = value;
            }
            get
            {
                return strPrintWidth;
            }
        }
    }
}
