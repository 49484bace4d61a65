using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 锁屏：当前操作员输入自己的口令才能解锁。解锁成功返回 DialogResult.Yes，锁定遮罩随之关闭；
    /// 口令不对时留在本窗口，不能关闭。
    /// </summary>
    public class frmLocked : Form
    {
        private Label lblDesc;
        private Label label3;
        private Label label4;
        private TextBox txtUserName;
        private TextBox txtPassword;
        private Button btnOK;
        private Button btnCancel;
        private bool bCanClose;

        public frmLocked()
        {
            InitializeComponent();
            ApplyUIText();
            txtUserName.Text = Tools.GetStringSysPara("操作员名称");
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            if (CheckPassword(txtPassword.Text))
            {
                bCanClose = true;
                this.DialogResult = DialogResult.Yes;
                this.Close();
                return;
            }
            RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0116);
            txtPassword.Text = string.Empty;
            txtPassword.Focus();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            txtPassword.Text = string.Empty;
            txtPassword.Focus();
        }

        /// <summary>
        /// 与操作员表中当前操作员的口令比较（口令按 fchrSalt 加密保存）
        /// </summary>
        private static bool CheckPassword(string password)
        {
            DataTable table = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                "SELECT fchrPassword, fchrSalt FROM Operator WITH(NOLOCK) WHERE fchrId=@id",
                new SqlParameter("@id", Tools.GetStringSysPara("操作员ID"))).Tables[0];
            if (table.Rows.Count == 0)
            {
                return false;
            }
            string saved = Tools.Decrypt(Tools.GetStringColumnValue(table.Rows[0]["fchrPassword"]),
                Tools.GetStringColumnValue(table.Rows[0]["fchrSalt"]));
            return string.Compare(password, saved, true) == 0;
        }

        private void frmLocked_Closing(object sender, FormClosingEventArgs e)
        {
            if (!bCanClose)
            {
                e.Cancel = true;
            }
        }

        private void ApplyUIText()
        {
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmLocked_Text;
            this.lblDesc.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmLocked_lblDesc_Text;
            this.label3.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmLocked_label3_Text;
            this.label4.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmLocked_label4_Text;
            this.btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmLocked_btnOK_Text;
            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmLocked_btnCancel_Text;
        }

        private void InitializeComponent()
        {
            this.lblDesc = new Label();
            this.label3 = new Label();
            this.label4 = new Label();
            this.txtUserName = new TextBox();
            this.txtPassword = new TextBox();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();

            this.lblDesc.Location = new Point(20, 16);
            this.lblDesc.Size = new Size(300, 24);
            this.lblDesc.Font = new Font(this.Font.FontFamily, 10.5F, FontStyle.Bold);
            this.lblDesc.Name = "lblDesc";

            this.label3.Location = new Point(20, 56);
            this.label3.Size = new Size(80, 22);
            this.label3.TextAlign = ContentAlignment.MiddleRight;
            this.label3.Name = "label3";
            this.txtUserName.Location = new Point(104, 56);
            this.txtUserName.Size = new Size(200, 22);
            this.txtUserName.ReadOnly = true;
            this.txtUserName.TabStop = false;
            this.txtUserName.Name = "txtUserName";

            this.label4.Location = new Point(20, 90);
            this.label4.Size = new Size(80, 22);
            this.label4.TextAlign = ContentAlignment.MiddleRight;
            this.label4.Name = "label4";
            this.txtPassword.Location = new Point(104, 90);
            this.txtPassword.Size = new Size(200, 22);
            this.txtPassword.UseSystemPasswordChar = true;
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.TabIndex = 0;

            this.btnOK.Location = new Point(124, 130);
            this.btnOK.Size = new Size(86, 28);
            this.btnOK.Name = "btnOK";
            this.btnOK.TabIndex = 1;
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            this.btnCancel.Location = new Point(218, 130);
            this.btnCancel.Size = new Size(86, 28);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);

            this.AcceptButton = this.btnOK;
            this.ClientSize = new Size(330, 176);
            this.Controls.AddRange(new Control[] { lblDesc, label3, txtUserName, label4, txtPassword, btnOK, btnCancel });
            this.ControlBox = false;
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.Name = "frmLocked";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.FormClosing += new FormClosingEventHandler(this.frmLocked_Closing);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
