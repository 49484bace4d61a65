namespace UFIDA.Retail.ControlPanel
{
    using System;
    using System.Windows.Forms;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Utility;

    /// <summary>
    /// About the program: product, version, company, the store's registration code and the
    /// security patches applied to the program files and to the database.
    /// </summary>
    public class FrmAbout : Form
    {
        private Label lblProduct;
        private Label lblVersion;
        private Label lblCompany;
        private Label lblCode;
        private Label lblCopyright;
        private Label lbHotFixes;
        private Label lbFileUpdateTime;
        private ListBox listHotFixes;
        private Label label2;
        private Label lbDatabaseUpdateTime;
        private Button btnOK;

        public FrmAbout()
        {
            InitializeComponent();
            ApplyUIText();
            // Runs last because LoadInformation appends values with += to the captions ApplyUIText
            // sets; run earlier, the resource captions would overwrite the values.
            LoadInformation();
        }

        /// <summary>
        /// Seven labels are stacked at 24-pixel steps from y=14: the seventh (lbFileUpdateTime)
        /// lands at 14+6*24=158 and ends at 178, just above the list at 184.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblProduct = new System.Windows.Forms.Label();
            this.lblVersion = new System.Windows.Forms.Label();
            this.lblCompany = new System.Windows.Forms.Label();
            this.lblCode = new System.Windows.Forms.Label();
            this.lblCopyright = new System.Windows.Forms.Label();
            this.lbHotFixes = new System.Windows.Forms.Label();
            this.lbFileUpdateTime = new System.Windows.Forms.Label();
            this.listHotFixes = new System.Windows.Forms.ListBox();
            this.label2 = new System.Windows.Forms.Label();
            this.lbDatabaseUpdateTime = new System.Windows.Forms.Label();
            this.btnOK = new System.Windows.Forms.Button();
            this.SuspendLayout();
            Label[] labels = new Label[] { this.lblProduct, this.lblVersion, this.lblCompany, this.lblCode, this.lblCopyright, this.lbHotFixes, this.lbFileUpdateTime };
            string[] names = new string[] { "lblProduct", "lblVersion", "lblCompany", "lblCode", "lblCopyright", "lbHotFixes", "lbFileUpdateTime" };
            for (int i = 0; i < labels.Length; i++)
            {
                labels[i].Location = new System.Drawing.Point(16, 14 + i * 24);
                labels[i].Name = names[i];
                labels[i].Size = new System.Drawing.Size(380, 20);
            }
            this.lblVersion.Text = "系统更新";
            this.lblCompany.Text = "公司名称";
            this.lblCode.Text = "注册代码";
            this.lbHotFixes.Text = "系统文件更新信息：";
            this.lbFileUpdateTime.Text = "更新时间：";
            // 
            // listHotFixes
            // 
            this.listHotFixes.Location = new System.Drawing.Point(16, 184);
            this.listHotFixes.Name = "listHotFixes";
            this.listHotFixes.Size = new System.Drawing.Size(380, 70);
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(16, 262);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(380, 20);
            this.label2.Text = "数据库更新信息：";
            // 
            // lbDatabaseUpdateTime
            // 
            this.lbDatabaseUpdateTime.Location = new System.Drawing.Point(16, 286);
            this.lbDatabaseUpdateTime.Name = "lbDatabaseUpdateTime";
            this.lbDatabaseUpdateTime.Size = new System.Drawing.Size(380, 20);
            this.lbDatabaseUpdateTime.Text = "更新时间：";
            // 
            // btnOK
            // 
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.Location = new System.Drawing.Point(321, 316);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 24);
            this.btnOK.Text = "确定(&O)";
            // 
            // FrmAbout
            // 
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnOK;
            this.ClientSize = new System.Drawing.Size(412, 352);
            this.Controls.AddRange(labels);
            this.Controls.Add(this.listHotFixes);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.lbDatabaseUpdateTime);
            this.Controls.Add(this.btnOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmAbout";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "关于";
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.lblProduct.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmAbout_lblProduct_Text;
            this.lblVersion.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmAbout_lblVersion_Text;
            this.lblCompany.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmAbout_lblCompany_Text;
            this.lblCode.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmAbout_lblCode_Text;
            this.lblCopyright.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmAbout_lblCopyright_Text;
            this.lbHotFixes.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmAbout_lbHotFixes_Text;
            this.lbFileUpdateTime.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmAbout_lbFileUpdateTime_Text;
            this.label2.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmAbout_label2_Text;
            this.lbDatabaseUpdateTime.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmAbout_lbDatabaseUpdateTime_Text;
            this.btnOK.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmAbout_btnOK_Text;
            this.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmAbout_Text;
        }

        private void LoadInformation()
        {
            this.lblProduct.Text = ProductInformation.Title;
            this.lblVersion.Text += " " + ProductInformation.Version + " (" + ProductInformation.InnerVersion + ")";
            // The configured company name wins; when it is null or empty the product's company is
            // shown instead.
            this.lblCompany.Text += " " + (string.IsNullOrEmpty(AppConfig.Instance.CompanyName) ? ProductInformation.Company : AppConfig.Instance.CompanyName);
            this.lblCode.Text += " " + AppConfig.Instance.UserId;
            this.lblCopyright.Text = ProductInformation.Copyright;
            this.lbFileUpdateTime.Text += " " + AppConfig.Instance.FileDateTime;
            this.listHotFixes.Items.AddRange(Tools.GetHotFixList());
            try
            {
                // A failing settings read is only logged, so the label keeps its bare caption and
                // the dialog still opens.
                this.lbDatabaseUpdateTime.Text += " " + Tools.GetSetting("DataBaseDateTime");
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }
    }
}
