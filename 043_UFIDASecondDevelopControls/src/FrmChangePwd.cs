/*
 * Lets an operator replace their login password. Each of the three label buttons moves focus to
 * the box held in its Tag, and entering any box points the on-screen keyboard at it, so keys type
 * into whichever box has focus. OK validates through CheckNewPassword and, only when that returns
 * null, writes the new password with a fresh salt to the Operator row named by SetOperName. It
 * then closes with DialogResult OK. Cancel closes through the form's CancelButton.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;

namespace UFIDA.SecondDevelop.Controls
{
    /// <summary>
    /// Changes the password of the operator chosen on the login window: the old password (checked
    /// against PassWord), the new one twice, typed on the keys or the keyboard. When the change is a
    /// must (expired or first login), the new password may not be the old one. The new password is
    /// stored salted, as the login window checks it.
    /// </summary>
    public class FrmChangePwd : Form
    {
        private Label label1;
        private Label labOperName;
        private Button btnOldPwd;
        private Button btnNewPwd;
        private Button btnNewPwd2;
        private TextBox txtOldPwd;
        private TextBox txtNewPwd;
        private TextBox txtNewPwd2;
        private UCKeyBoard ucKeyBoard1;
        private Button btnOK;
        private Button btnCancel;
        /// <summary>
        /// Set only by SetOperName; if that is not called before OK, the update looks for an empty
        /// login name.
        /// </summary>
        private string strOperName;

        public FrmChangePwd()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The operator's present password, in plain text.
        /// </summary>
        public string PassWord { get; set; }

        /// <summary>
        /// True when the operator must change the password before logging in.
        /// </summary>
        public bool MustChangePwd { get; set; }

        public void SetOperName(string operName)
        {
            strOperName = operName;
            labOperName.Text = operName;
        }

        private void InitializeComponent()
        {
            label1 = new Label();
            labOperName = new Label();
            btnOldPwd = new Button();
            btnNewPwd = new Button();
            btnNewPwd2 = new Button();
            txtOldPwd = new TextBox();
            txtNewPwd = new TextBox();
            txtNewPwd2 = new TextBox();
            ucKeyBoard1 = new UCKeyBoard();
            btnOK = new Button();
            btnCancel = new Button();
            SuspendLayout();
            label1.Location = new Point(12, 15);
            label1.Size = new Size(90, 18);
            label1.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmChangePwd_label1_Text;
            labOperName.Location = new Point(108, 15);
            labOperName.Size = new Size(200, 18);
            Button[] fieldButtons = { btnOldPwd, btnNewPwd, btnNewPwd2 };
            TextBox[] fields = { txtOldPwd, txtNewPwd, txtNewPwd2 };
            for (int i = 0; i < fields.Length; i++)
            {
                fieldButtons[i].Location = new Point(12, 42 + i * 32);
                fieldButtons[i].Size = new Size(90, 26);
                fieldButtons[i].Tag = fields[i];
                fieldButtons[i].Click += new EventHandler(btnField_Click);
                fields[i].Location = new Point(108, 44 + i * 32);
                fields[i].Size = new Size(200, 21);
                fields[i].PasswordChar = '*';
                fields[i].Enter += new EventHandler(txtField_Enter);
            }
            btnOldPwd.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmChangePwd_btnOldPwd_Text;
            btnNewPwd.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmChangePwd_btnNewPwd_Text;
            btnNewPwd2.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmChangePwd_btnNewPwd2_Text;
            ucKeyBoard1.Location = new Point(3, 142);
            ucKeyBoard1.Size = new Size(457, 132);
            btnOK.Location = new Point(300, 284);
            btnOK.Size = new Size(72, 30);
            btnOK.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmChangePwd_btnOK_Text;
            btnOK.Click += new EventHandler(btnOK_Click);
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Location = new Point(384, 284);
            btnCancel.Size = new Size(72, 30);
            btnCancel.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmChangePwd_btnCancel_Text;
            AcceptButton = btnOK;
            CancelButton = btnCancel;
            ClientSize = new Size(464, 324);
            Controls.AddRange(new Control[] { label1, labOperName, btnOldPwd, btnNewPwd, btnNewPwd2, txtOldPwd, txtNewPwd, txtNewPwd2, ucKeyBoard1, btnOK, btnCancel });
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "FrmChangePwd";
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmChangePwd_Text;
            Load += new EventHandler(FrmChangePwd_Load);
            ResumeLayout(false);
            PerformLayout();
        }

        private void FrmChangePwd_Load(object sender, EventArgs e)
        {
            // Selecting the old-password box at load fires its Enter handler, which attaches the
            // keyboard before any key is pressed.
            txtOldPwd.Select();
        }

        private void btnField_Click(object sender, EventArgs e)
        {
            ((Control)((Button)sender).Tag).Select();
        }

        private void txtField_Enter(object sender, EventArgs e)
        {
            ucKeyBoard1.parentControl = sender as Control;
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            string message = CheckNewPassword(txtOldPwd.Text, txtNewPwd.Text, txtNewPwd2.Text);
            if (message != null)
            {
                RetailMessageBox.ShowWarning(message);
                return;
            }
            UpdatePassword(txtNewPwd.Text);
            RetailMessageBox.ShowInformation(UFIDA_SecondDevelop_Controls.RES_STR_INFO_0032);
            DialogResult = DialogResult.OK;
            Close();
        }

        /// <summary>
        /// Null when the entries may be saved, else the message to show.
        /// </summary>
        private string CheckNewPassword(string oldPwd, string newPwd, string newPwd2)
        {
            // The checks run in order and the first failure wins: wrong old password, then
            // mismatched new entries, then, only when MustChangePwd is set, a new password equal
            // to the old one. A null PassWord compares as empty, so an empty entry passes.
            if (oldPwd != (PassWord ?? string.Empty))
            {
                return UFIDA_SecondDevelop_Controls.RES_STR_INFO_0029;
            }
            if (newPwd != newPwd2)
            {
                return UFIDA_SecondDevelop_Controls.RES_STR_INFO_0030;
            }
            if (MustChangePwd && newPwd == oldPwd)
            {
                return UFIDA_SecondDevelop_Controls.RES_STR_INFO_0031;
            }
            return null;
        }

        private void UpdatePassword(string newPwd)
        {
            // Each change gets a new salt. The encrypted value and the salt are stored together so
            // that the login check can repeat Encrypt with the same salt.
            string strSalt = Tools.CreateEncryptKey();
            // fdtmLastUpdated is set from the database server's clock, not the client's.
            string strSql = "UPDATE Operator SET fchrPassword=@Password, fchrSalt=@Salt, fdtmLastUpdated=getdate() WHERE fchrLoginName=@LoginName";
            using (SqlConnection conn = new SqlConnection(Tools.GetStringSysPara("SysConn")))
            using (SqlCommand cmd = new SqlCommand(strSql, conn))
            {
                cmd.CommandType = CommandType.Text;
                cmd.Parameters.AddWithValue("@Password", Tools.Encrypt(newPwd, strSalt));
                cmd.Parameters.AddWithValue("@Salt", strSalt);
                cmd.Parameters.AddWithValue("@LoginName", strOperName ?? string.Empty);
                conn.Open();
                // Any SQL error propagates to btnOK_Click, which skips the success message and the
                // close.
                cmd.ExecuteNonQuery();
            }
        }
    }
}
