/*
 * Shows a language list and three check boxes for zero-stock items, all filled from AppConfig and
 * SysPara when the form is built. On OK the three flags are written to SysPara and saved through
 * AppConfig. A changed language is saved to the config and the user setting, then the form closes
 * and the main window restarts.
 */
namespace UFIDA.Retail.ControlPanel
{
    using System;
    using System.Windows.Forms;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Interfaces;

    /// <summary>
    /// The terminal's options: the language of its screens (kept in its config; it takes effect
    /// when the program starts again) and whether the stock count lists show items with no stock
    /// (kept in UserSetting).
    /// </summary>
    public class FrmOption : Form
    {
        private readonly IMainWindow mainWindow;

        private GroupBox groupBoxLanguage;
        private ComboBox cboLanguage;
        private GroupBox groupBoxZero;
        private CheckBox chkShowZeroPD;
        private CheckBox chkShowZeroPDR;
        private CheckBox chkShowZeroPZR;
        private Button btnOK;
        private Button btnCancel;

        public FrmOption(IMainWindow mainWindow)
        {
            this.mainWindow = mainWindow;
            InitializeComponent();
            LoadOptions();
        }

        private void InitializeComponent()
        {
            this.groupBoxLanguage = new System.Windows.Forms.GroupBox();
            this.cboLanguage = new System.Windows.Forms.ComboBox();
            this.groupBoxZero = new System.Windows.Forms.GroupBox();
            this.chkShowZeroPD = new System.Windows.Forms.CheckBox();
            this.chkShowZeroPDR = new System.Windows.Forms.CheckBox();
            this.chkShowZeroPZR = new System.Windows.Forms.CheckBox();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            this.groupBoxLanguage.Location = new System.Drawing.Point(12, 8);
            this.groupBoxLanguage.Size = new System.Drawing.Size(330, 54);
            this.groupBoxLanguage.Text = UFIDA_Retail_ControlPanel.RES_STR_LABEL_LANGUAGE;
            this.cboLanguage.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cboLanguage.Location = new System.Drawing.Point(12, 20);
            this.cboLanguage.Name = "cboLanguage";
            this.cboLanguage.Size = new System.Drawing.Size(300, 20);
            this.groupBoxLanguage.Controls.Add(this.cboLanguage);
            this.groupBoxZero.Location = new System.Drawing.Point(12, 68);
            this.groupBoxZero.Size = new System.Drawing.Size(330, 100);
            this.groupBoxZero.Text = "盘点";
            this.chkShowZeroPD.Location = new System.Drawing.Point(12, 20);
            this.chkShowZeroPD.Size = new System.Drawing.Size(310, 20);
            this.chkShowZeroPD.Text = "盘点单显示库存为零的商品";
            this.chkShowZeroPDR.Location = new System.Drawing.Point(12, 46);
            this.chkShowZeroPDR.Size = new System.Drawing.Size(310, 20);
            this.chkShowZeroPDR.Text = "参照盘点单时显示库存为零的商品";
            this.chkShowZeroPZR.Location = new System.Drawing.Point(12, 72);
            this.chkShowZeroPZR.Size = new System.Drawing.Size(310, 20);
            this.chkShowZeroPZR.Text = "盘点差异显示库存为零的商品";
            this.groupBoxZero.Controls.AddRange(new Control[] { this.chkShowZeroPD, this.chkShowZeroPDR, this.chkShowZeroPZR });
            this.btnOK.Location = new System.Drawing.Point(186, 178);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 24);
            this.btnOK.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmLogin_btnOK_Text;
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(267, 178);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 24);
            this.btnCancel.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmLogin_btnCancel_Text;
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(354, 214);
            this.Controls.AddRange(new Control[] { this.groupBoxLanguage, this.groupBoxZero, this.btnOK, this.btnCancel });
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmOption";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_optionToolStripMenuItem_Text;
            this.ResumeLayout(false);
        }

        private void LoadOptions()
        {
            this.cboLanguage.Items.AddRange(AppConfig.Instance.SupporttingCultures);
            // If the saved culture is not in the list, nothing is selected, and OK then leaves the
            // language unchanged.
            this.cboLanguage.SelectedItem = AppConfig.Instance.UICultureName;
            this.chkShowZeroPD.Checked = SysPara.GetBoolean("ShowZeroQuantityDataForPD");
            this.chkShowZeroPDR.Checked = SysPara.GetBoolean("ShowZeroQuantityDataForPDR");
            this.chkShowZeroPZR.Checked = SysPara.GetBoolean("ShowZeroQuantityDataForPZR");
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            SysPara.AddSysPara("ShowZeroQuantityDataForPD", this.chkShowZeroPD.Checked);
            SysPara.AddSysPara("ShowZeroQuantityDataForPDR", this.chkShowZeroPDR.Checked);
            SysPara.AddSysPara("ShowZeroQuantityDataForPZR", this.chkShowZeroPZR.Checked);
            AppConfig.Instance.SaveShowZeroQuantityData();

            string culture = this.cboLanguage.SelectedItem as string;
            // No selection (null) or the same culture counts as unchanged, so nothing is saved and
            // no restart happens.
            bool cultureChanged = culture != null && culture != AppConfig.Instance.UICultureName;
            if (cultureChanged)
            {
                AppConfig.Instance.UICultureName = culture;
                // The culture is set before SaveSettings so that the saved config carries it, and
                // it is also recorded in SysPara and the user setting.
                AppConfig.Instance.SaveSettings();
                SysPara.AddSysPara("UICultureName", culture);
                SysPara.UpdateUserSetting("UICultureName");
            }
            // The form closes before Restart, so the dialog is gone when the main window restarts;
            // a null mainWindow skips the restart.
            this.DialogResult = DialogResult.OK;
            this.Close();
            // The screens take the new language when the program starts again.
            if (cultureChanged && this.mainWindow != null)
            {
                this.mainWindow.Restart();
            }
        }
    }
}
