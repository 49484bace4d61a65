/*
 * Lets an operator set a new password. SetOperName loads the login name and display name from
 * Operator, while PassWord and MustChangePwd set the rules. OK checks the two entries and writes
 * the encrypted password with a fresh salt. The dialog closes with OK only after the update
 * touched a row; validation or database failures leave it open with a message.
 */
namespace UFIDA.Retail.ControlPanel
{
    using System;
    using System.Data;
    using System.Data.SqlClient;
    using System.Windows.Forms;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Utility;

    /// <summary>
    /// Changes an operator's password: the new password twice; it is saved encrypted with a new
    /// salt and its date restarts the password's validity. When MustChangePwd is set (an empty or
    /// expired password) the new password may be neither empty nor the old one.
    /// </summary>
    public class frmChangePwd : Form
    {
        private Label label1;
        private Label label6;
        private Label label2;
        private Label label7;
        private Label label3;
        public TextBox txtNewPwd;
        private Label label4;
        private TextBox txtConfirmPwd;
        private Button btnOK;
        private Button btnCancel;

        /// <summary>
        /// The key of both the name lookup and the update; it stays empty until SetOperName is
        /// called.
        /// </summary>
        private string operName = string.Empty;
        private bool mustChangePwd;
        private string passWord = string.Empty;

        public frmChangePwd()
        {
            InitializeComponent();
            ApplyUIText();
        }

        public bool MustChangePwd
        {
            get { return mustChangePwd; }
            set { mustChangePwd = value; }
        }

        /// <summary>The operator's present password.</summary>
        public string PassWord
        {
            get { return passWord; }
            // Null is kept as empty so the comparison in btnOK_Click never meets null.
            set { passWord = value ?? string.Empty; }
        }

        /// <summary>Shows the operator's login name and name.</summary>
        public void SetOperName(string loginName)
        {
            operName = loginName ?? string.Empty;
            label6.Text = operName;
            // Cleared first so a failed lookup leaves the name blank rather than showing the
            // resource text; the error is only logged.
            label7.Text = string.Empty;
            try
            {
                object name = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text,
                    "SELECT fchrName FROM Operator WHERE fchrLoginName=@login", new SqlParameter("@login", operName));
                label7.Text = Tools.GetStringColumnValue(name);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label7 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.txtNewPwd = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.txtConfirmPwd = new System.Windows.Forms.TextBox();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(16, 18);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(100, 20);
            this.label1.Text = "操作员编码：";
            // 
            // label6
            // 
            this.label6.Location = new System.Drawing.Point(120, 18);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(170, 20);
            this.label6.Text = "Label";
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(16, 44);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(100, 20);
            this.label2.Text = "姓名：";
            // 
            // label7
            // 
            this.label7.Location = new System.Drawing.Point(120, 44);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(170, 20);
            this.label7.Text = "Label";
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(16, 72);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(100, 20);
            this.label3.Text = "新密码(&N)：";
            // 
            // txtNewPwd
            // 
            this.txtNewPwd.Location = new System.Drawing.Point(120, 69);
            this.txtNewPwd.Name = "txtNewPwd";
            this.txtNewPwd.PasswordChar = '*';
            this.txtNewPwd.Size = new System.Drawing.Size(170, 21);
            this.txtNewPwd.TabIndex = 0;
            // 
            // label4
            // 
            this.label4.Location = new System.Drawing.Point(16, 100);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(100, 20);
            this.label4.Text = "确认密码(&R)：";
            // 
            // txtConfirmPwd
            // 
            this.txtConfirmPwd.Location = new System.Drawing.Point(120, 97);
            this.txtConfirmPwd.Name = "txtConfirmPwd";
            this.txtConfirmPwd.PasswordChar = '*';
            this.txtConfirmPwd.Size = new System.Drawing.Size(170, 21);
            this.txtConfirmPwd.TabIndex = 1;
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(134, 134);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 24);
            this.btnOK.TabIndex = 2;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(215, 134);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 24);
            this.btnCancel.TabIndex = 3;
            this.btnCancel.Text = "取消(&C)";
            // 
            // frmChangePwd
            // 
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(306, 172);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.label6);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label7);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.txtNewPwd);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.txtConfirmPwd);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmChangePwd";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "修改密码";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// Also fills label6 and label7, which SetOperName overwrites when it is called after
        /// construction.
        /// </summary>
        private void ApplyUIText()
        {
            this.label1.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmChangePwd_label1_Text;
            this.label2.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmChangePwd_label2_Text;
            this.label3.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmChangePwd_label3_Text;
            this.label4.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmChangePwd_label4_Text;
            this.label6.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmChangePwd_label6_Text;
            this.label7.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmChangePwd_label7_Text;
            this.btnOK.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmChangePwd_btnOK_Text;
            this.btnCancel.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmChangePwd_btnCancel_Text;
            this.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmChangePwd_Text;
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            string newPwd = this.txtNewPwd.Text.Trim();
            // Both entries are trimmed, so "abc " and "abc" count as equal; a mismatch puts the
            // cursor in the confirm box.
            if (newPwd != this.txtConfirmPwd.Text.Trim())
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_ControlPanel.RES_STR_INFO_0056);
                this.txtConfirmPwd.Focus();
                return;
            }
            // Enforced only under MustChangePwd; otherwise an empty password passes. Example: with
            // PassWord "123", the entry " 123 " trims to "123" and is refused.
            if (mustChangePwd && (newPwd.Length == 0 || newPwd == passWord))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_ControlPanel.RES_STR_INFO_0053);
                this.txtNewPwd.Focus();
                return;
            }

            // A new salt is made on each change and stored beside the ciphertext that
            // Tools.Encrypt makes with it.
            string salt = Tools.CreateEncryptKey();
            int rows;
            try
            {
                rows = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text,
                    "UPDATE Operator SET fchrPassword=@password, fchrSalt=@salt, fdtmLastUpdated=GETDATE() WHERE fchrLoginName=@login",
                    new SqlParameter("@password", Tools.Encrypt(newPwd, salt)),
                    new SqlParameter("@salt", salt),
                    new SqlParameter("@login", operName));
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowError(ex.Message);
                return;
            }
            // No row matched the login name, for example when SetOperName was never called.
            if (rows <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_ControlPanel.RES_STR_INFO_0055);
                return;
            }
            RetailMessageBox.ShowInformation(UFIDA_Retail_ControlPanel.RES_STR_INFO_0058);
            // btnOK has no DialogResult of its own, so only this path closes the dialog with OK.
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
    }
}
