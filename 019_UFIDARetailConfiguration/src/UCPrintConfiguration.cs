/*
 * Lets the user pick a report printer and a receipt printer, and enter free text for more receipt
 * printers, then moves these three values between the controls and AppConfig.Instance.
 * LoadConfiguration fills both combo boxes with the installed printer names and then writes the
 * saved names into their Text. Configure writes the trimmed texts back and always returns true.
 * Reset just reloads. The labels set by the designer code are replaced with resource strings right
 * after construction.
 */
using System;
using System.Drawing.Printing;
using System.Windows.Forms;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Configuration
{
    /// <summary>
    /// 打印配置：报表打印机、小票打印机和多台小票打印机（以分号分隔）。
    /// </summary>
    public class UCPrintConfiguration : UserControl, IConfigurationControl
    {
        private GroupBox groupBoxPrinter;
        private Label labelReportPrinter;
        private ComboBox cboReportPrinter;
        private Label labelPOSPrinter;
        private ComboBox cboPOSPrinter;
        private Label labelMultiPOSPrinters;
        private TextBox txtMultiPOSPrinters;

        public UCPrintConfiguration()
        {
            InitializeComponent();
            // Must run after InitializeComponent, because it overwrites the hard-coded texts set
            // there and the label fields are null until then.
            ApplyUIText();
        }

        private void InitializeComponent()
        {
            this.groupBoxPrinter = new System.Windows.Forms.GroupBox();
            this.labelReportPrinter = new System.Windows.Forms.Label();
            this.cboReportPrinter = new System.Windows.Forms.ComboBox();
            this.labelPOSPrinter = new System.Windows.Forms.Label();
            this.cboPOSPrinter = new System.Windows.Forms.ComboBox();
            this.labelMultiPOSPrinters = new System.Windows.Forms.Label();
            this.txtMultiPOSPrinters = new System.Windows.Forms.TextBox();
            this.groupBoxPrinter.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBoxPrinter
            // 
            this.groupBoxPrinter.Controls.Add(this.labelReportPrinter);
            this.groupBoxPrinter.Controls.Add(this.cboReportPrinter);
            this.groupBoxPrinter.Controls.Add(this.labelPOSPrinter);
            this.groupBoxPrinter.Controls.Add(this.cboPOSPrinter);
            this.groupBoxPrinter.Controls.Add(this.labelMultiPOSPrinters);
            this.groupBoxPrinter.Controls.Add(this.txtMultiPOSPrinters);
            this.groupBoxPrinter.Location = new System.Drawing.Point(13, 10);
            this.groupBoxPrinter.Name = "groupBoxPrinter";
            this.groupBoxPrinter.Size = new System.Drawing.Size(360, 120);
            this.groupBoxPrinter.TabIndex = 0;
            this.groupBoxPrinter.TabStop = false;
            this.groupBoxPrinter.Text = "打印机";
            // 
            // labelReportPrinter
            // 
            this.labelReportPrinter.Location = new System.Drawing.Point(10, 24);
            this.labelReportPrinter.Name = "labelReportPrinter";
            this.labelReportPrinter.Size = new System.Drawing.Size(100, 20);
            this.labelReportPrinter.Text = "报表打印机:";
            // 
            // cboReportPrinter
            // 
            this.cboReportPrinter.Location = new System.Drawing.Point(115, 21);
            this.cboReportPrinter.Name = "cboReportPrinter";
            this.cboReportPrinter.Size = new System.Drawing.Size(230, 20);
            this.cboReportPrinter.TabIndex = 0;
            // 
            // labelPOSPrinter
            // 
            this.labelPOSPrinter.Location = new System.Drawing.Point(10, 52);
            this.labelPOSPrinter.Name = "labelPOSPrinter";
            this.labelPOSPrinter.Size = new System.Drawing.Size(100, 20);
            this.labelPOSPrinter.Text = "小票打印机:";
            // 
            // cboPOSPrinter
            // 
            this.cboPOSPrinter.Location = new System.Drawing.Point(115, 49);
            this.cboPOSPrinter.Name = "cboPOSPrinter";
            this.cboPOSPrinter.Size = new System.Drawing.Size(230, 20);
            this.cboPOSPrinter.TabIndex = 1;
            // 
            // labelMultiPOSPrinters
            // 
            this.labelMultiPOSPrinters.Location = new System.Drawing.Point(10, 80);
            this.labelMultiPOSPrinters.Name = "labelMultiPOSPrinters";
            this.labelMultiPOSPrinters.Size = new System.Drawing.Size(100, 20);
            this.labelMultiPOSPrinters.Text = "多台小票打印机:";
            // 
            // txtMultiPOSPrinters
            // 
            this.txtMultiPOSPrinters.Location = new System.Drawing.Point(115, 77);
            this.txtMultiPOSPrinters.Name = "txtMultiPOSPrinters";
            this.txtMultiPOSPrinters.Size = new System.Drawing.Size(230, 21);
            this.txtMultiPOSPrinters.TabIndex = 2;
            // 
            // UCPrintConfiguration
            // 
            this.Controls.Add(this.groupBoxPrinter);
            this.Name = "UCPrintConfiguration";
            this.Size = new System.Drawing.Size(389, 273);
            this.groupBoxPrinter.ResumeLayout(false);
            this.groupBoxPrinter.PerformLayout();
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.groupBoxPrinter.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCPrintConfiguration_groupBoxPrinter_Text;
            this.labelReportPrinter.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCPrintConfiguration_labelReportPrinter_Text;
            this.labelPOSPrinter.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCPrintConfiguration_labelPOSPrinter_Text;
            this.labelMultiPOSPrinters.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCPrintConfiguration_labelMultiPOSPrinters_Text;
        }

        private void FillPrinters(ComboBox comboBox)
        {
            // Clearing first stops a second load from listing every printer twice; Reset calls
            // LoadConfiguration again.
            comboBox.Items.Clear();
            try
            {
                foreach (string printer in PrinterSettings.InstalledPrinters)
                {
                    comboBox.Items.Add(printer);
                }
            }
            catch (Exception ex)
            {
                // No printing system: the names can still be typed.
                UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
            }
        }

        #region IConfigurationControl 成员

        public string Title
        {
            get { return UFIDA_Retail_Configuration.RES_STR_INFO_0048; }
        }

        public string HelpText
        {
            get { return UFIDA_Retail_Configuration.RES_STR_INFO_0049; }
        }

        public void LoadConfiguration()
        {
            // The lists are filled before Text is set. A combo box of the default editable style
            // keeps any text, so a saved printer that is not installed still shows as typed.
            FillPrinters(this.cboReportPrinter);
            FillPrinters(this.cboPOSPrinter);
            this.cboReportPrinter.Text = AppConfig.Instance.ReportPrinter;
            this.cboPOSPrinter.Text = AppConfig.Instance.POSPrinter;
            this.txtMultiPOSPrinters.Text = AppConfig.Instance.MultiPOSPrinters;
        }

        public bool Configure()
        {
            // Only surrounding spaces are removed. An empty box is stored as an empty name, and
            // nothing here checks the name against the installed printers.
            AppConfig.Instance.ReportPrinter = this.cboReportPrinter.Text.Trim();
            AppConfig.Instance.POSPrinter = this.cboPOSPrinter.Text.Trim();
            AppConfig.Instance.MultiPOSPrinters = this.txtMultiPOSPrinters.Text.Trim();
            return true;
        }

        public void Reset()
        {
            LoadConfiguration();
        }

        #endregion
    }
}
