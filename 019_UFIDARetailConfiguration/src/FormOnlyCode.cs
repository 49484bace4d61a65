/*
 * Runs a modal dialog that exchanges a code typed by the user for two registration values from a
 * remote server. The caller sets RemoteHost and the proxy properties before showing the dialog,
 * because each OK click copies them into a new DataExchange Agent and calls GetRegisteInfo. Only
 * when that call succeeds and returns a non-empty user ID and key are UserID and RegKey assigned
 * and DialogResult set to OK. Every failure shows a message and leaves the dialog open with the
 * old values. Cancel or Escape closes it with DialogResult.Cancel.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Configuration
{
    /// <summary>
    /// 唯一码快速注册：输入零售管理端为门店生成的唯一码，从服务器取得门店的接口标识和注册键值。
    /// </summary>
    public class FormOnlyCode : Form
    {
        private Label label1;
        private TextBox txtOnlyCode;
        private Button btnOK;
        private Button btnCancel;

        /// <summary>
        /// Connection and proxy settings supplied by the caller and copied into the Agent on each
        /// OK click.
        /// </summary>
        private string _remoteHost = string.Empty;
        private string _proxyDomain = string.Empty;
        private string _proxyUser = string.Empty;
        private string _proxyPwd = string.Empty;
        private bool _enableProxy;
        /// <summary>
        /// Stays empty until a lookup fully succeeds, so the caller should read it only after
        /// DialogResult.OK.
        /// </summary>
        private string _userID = string.Empty;
        private string _regKey = string.Empty;

        public FormOnlyCode()
        {
            InitializeComponent();
            // Runs after InitializeComponent so the resource strings replace the designer's fixed
            // Chinese texts.
            ApplyUIText();
        }

        public string RemoteHost
        {
            get { return _remoteHost; }
            set { _remoteHost = value; }
        }

        public string ProxyDomain
        {
            get { return _proxyDomain; }
            set { _proxyDomain = value; }
        }

        public string ProxyUser
        {
            get { return _proxyUser; }
            set { _proxyUser = value; }
        }

        public string ProxyPwd
        {
            get { return _proxyPwd; }
            set { _proxyPwd = value; }
        }

        public bool EnableProxy
        {
            get { return _enableProxy; }
            set { _enableProxy = value; }
        }

        /// <summary>门店接口标识，注册成功后有值。</summary>
        public string UserID
        {
            get { return _userID; }
        }

        /// <summary>门店注册键值，注册成功后有值。</summary>
        public string RegKey
        {
            get { return _regKey; }
        }

        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.txtOnlyCode = new System.Windows.Forms.TextBox();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(12, 22);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(60, 20);
            this.label1.Text = "唯一码:";
            // 
            // txtOnlyCode
            // 
            this.txtOnlyCode.Location = new System.Drawing.Point(78, 19);
            this.txtOnlyCode.Name = "txtOnlyCode";
            this.txtOnlyCode.Size = new System.Drawing.Size(230, 21);
            this.txtOnlyCode.TabIndex = 0;
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(152, 56);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 24);
            this.btnOK.TabIndex = 1;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(233, 56);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 24);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "取消(&C)";
            // 
            // FormOnlyCode
            // 
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(324, 94);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.txtOnlyCode);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormOnlyCode";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "唯一码快速注册";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private void ApplyUIText()
        {
            this.label1.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FormOnlyCode_label1_Text;
            this.btnOK.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FormOnlyCode_btnOK_Text;
            this.btnCancel.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FormOnlyCode_btnCancel_Text;
            this.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FormOnlyCode_Text;
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // Surrounding spaces are dropped, so an input of only blanks counts as empty and never
            // reaches the server.
            string onlyCode = this.txtOnlyCode.Text.Trim();
            if (onlyCode == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0024);
                this.txtOnlyCode.Focus();
                return;
            }

            // A fresh Agent is built on every click, so settings changed on the dialog's
            // properties between clicks take effect.
            UFIDA.Retail.DataExchange.Agent agentApi = new UFIDA.Retail.DataExchange.Agent();
            agentApi.RemoteHost = this.RemoteHost;
            agentApi.ProxyDomain = this.ProxyDomain;
            agentApi.ProxyUser = this.ProxyUser;
            agentApi.ProxyPwd = this.ProxyPwd;
            agentApi.EnableProxy = this.EnableProxy;
            agentApi.UICultureName = Tools.GetStringSysPara("UICultureName");

            string userId = string.Empty;
            string regKey = string.Empty;
            try
            {
                CursorHelper.SetCursorWaiting();
                // The out values come back through ref parameters and are only copied into the
                // fields further down.
                bool isSuccessed = agentApi.GetRegisteInfo(onlyCode, ref userId, ref regKey);
                // Restored right after the call, because the returns that follow skip any later
                // cleanup.
                CursorHelper.RestoreCursor();
                if (!isSuccessed)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_Configuration.RES_STR_INFO_0002);
                    return;
                }
                // A successful call that returns either value empty is still treated as a failure,
                // so both values must be present.
                if (string.IsNullOrEmpty(userId) || string.IsNullOrEmpty(regKey))
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_Configuration.RES_STR_INFO_0003);
                    return;
                }
            }
            catch (Exception ex)
            {
                // The exception skips the restore after the call, so the cursor must be reset here
                // too.
                CursorHelper.RestoreCursor();
                Logger.WriteLine(ex.ToString());
                RetailMessageBox.ShowError(UFIDA_Retail_Configuration.RES_STR_INFO_0036 + ex.Message);
                return;
            }

            // Reached only after every check has passed, so the properties never hold a
            // half-finished result.
            _userID = userId;
            _regKey = regKey;
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
    }
}
