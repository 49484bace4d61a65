/*
 * Edits the database connection settings held in AppConfig as a page of the configuration wizard.
 * LoadConfiguration copies AppConfig into the boxes, and Reset calls it again. Configure checks
 * the input, tests the connection, and writes back only when a value differs from AppConfig,
 * setting MustRestart in that case. The test button uses the same CheckInput and TestConnection as
 * Configure, so a test shows the same result Configure would see. This class never sets
 * NeedRestart.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Configuration
{
    /// <summary>
    /// 数据库配置：服务器、身份验证方式（Windows 或 SQL Server 登录）、用户、密码和数据库名。
    /// </summary>
    public class UCDatabaseConfiguration : UserControl, IConfigurationControl, IConfigurationControlRestartable
    {
        /// <summary>
        /// Backing fields for IConfigurationControlRestartable; only MustRestart is set by this
        /// class, and only inside Configure.
        /// </summary>
        private bool _needRestart = false;
        private bool _mustRestart = false;

        private GroupBox groupBoxDatabase;
        private Label labelServer;
        private TextBox txtDatabaseServer;
        private CheckBox checkBoxSSPI;
        private Label labelUserName;
        private TextBox txtDatabaseUserName;
        private Label labelPassword;
        private TextBox txtDatabasePassword;
        private Label labelDatabase;
        private TextBox txtDatabaseName;
        private Button btnTest;

        public UCDatabaseConfiguration()
        {
            InitializeComponent();
            ApplyUIText();
        }

        private void InitializeComponent()
        {
            this.groupBoxDatabase = new System.Windows.Forms.GroupBox();
            this.labelServer = new System.Windows.Forms.Label();
            this.txtDatabaseServer = new System.Windows.Forms.TextBox();
            this.checkBoxSSPI = new System.Windows.Forms.CheckBox();
            this.labelUserName = new System.Windows.Forms.Label();
            this.txtDatabaseUserName = new System.Windows.Forms.TextBox();
            this.labelPassword = new System.Windows.Forms.Label();
            this.txtDatabasePassword = new System.Windows.Forms.TextBox();
            this.labelDatabase = new System.Windows.Forms.Label();
            this.txtDatabaseName = new System.Windows.Forms.TextBox();
            this.btnTest = new System.Windows.Forms.Button();
            this.groupBoxDatabase.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBoxDatabase
            // 
            this.groupBoxDatabase.Controls.Add(this.labelServer);
            this.groupBoxDatabase.Controls.Add(this.txtDatabaseServer);
            this.groupBoxDatabase.Controls.Add(this.checkBoxSSPI);
            this.groupBoxDatabase.Controls.Add(this.labelUserName);
            this.groupBoxDatabase.Controls.Add(this.txtDatabaseUserName);
            this.groupBoxDatabase.Controls.Add(this.labelPassword);
            this.groupBoxDatabase.Controls.Add(this.txtDatabasePassword);
            this.groupBoxDatabase.Controls.Add(this.labelDatabase);
            this.groupBoxDatabase.Controls.Add(this.txtDatabaseName);
            this.groupBoxDatabase.Location = new System.Drawing.Point(13, 10);
            this.groupBoxDatabase.Name = "groupBoxDatabase";
            this.groupBoxDatabase.Size = new System.Drawing.Size(360, 170);
            this.groupBoxDatabase.TabIndex = 0;
            this.groupBoxDatabase.TabStop = false;
            this.groupBoxDatabase.Text = "数据库服务器";
            // 
            // labelServer
            // 
            this.labelServer.Location = new System.Drawing.Point(10, 24);
            this.labelServer.Name = "labelServer";
            this.labelServer.Size = new System.Drawing.Size(90, 20);
            this.labelServer.Text = "服务器:";
            // 
            // txtDatabaseServer
            // 
            this.txtDatabaseServer.Location = new System.Drawing.Point(105, 21);
            this.txtDatabaseServer.Name = "txtDatabaseServer";
            this.txtDatabaseServer.Size = new System.Drawing.Size(240, 21);
            this.txtDatabaseServer.TabIndex = 0;
            // 
            // checkBoxSSPI
            // 
            this.checkBoxSSPI.Location = new System.Drawing.Point(105, 48);
            this.checkBoxSSPI.Name = "checkBoxSSPI";
            this.checkBoxSSPI.Size = new System.Drawing.Size(240, 20);
            this.checkBoxSSPI.TabIndex = 1;
            this.checkBoxSSPI.Text = "使用 Windows 身份验证";
            this.checkBoxSSPI.CheckedChanged += new System.EventHandler(this.checkBoxSSPI_CheckedChanged);
            // 
            // labelUserName
            // 
            this.labelUserName.Location = new System.Drawing.Point(10, 77);
            this.labelUserName.Name = "labelUserName";
            this.labelUserName.Size = new System.Drawing.Size(90, 20);
            this.labelUserName.Text = "用户:";
            // 
            // txtDatabaseUserName
            // 
            this.txtDatabaseUserName.Location = new System.Drawing.Point(105, 74);
            this.txtDatabaseUserName.Name = "txtDatabaseUserName";
            this.txtDatabaseUserName.Size = new System.Drawing.Size(240, 21);
            this.txtDatabaseUserName.TabIndex = 2;
            // 
            // labelPassword
            // 
            this.labelPassword.Location = new System.Drawing.Point(10, 104);
            this.labelPassword.Name = "labelPassword";
            this.labelPassword.Size = new System.Drawing.Size(90, 20);
            this.labelPassword.Text = "密码:";
            // 
            // txtDatabasePassword
            // 
            this.txtDatabasePassword.Location = new System.Drawing.Point(105, 101);
            this.txtDatabasePassword.Name = "txtDatabasePassword";
            this.txtDatabasePassword.PasswordChar = '*';
            this.txtDatabasePassword.Size = new System.Drawing.Size(240, 21);
            this.txtDatabasePassword.TabIndex = 3;
            // 
            // labelDatabase
            // 
            this.labelDatabase.Location = new System.Drawing.Point(10, 131);
            this.labelDatabase.Name = "labelDatabase";
            this.labelDatabase.Size = new System.Drawing.Size(90, 20);
            this.labelDatabase.Text = "数据库:";
            // 
            // txtDatabaseName
            // 
            this.txtDatabaseName.Location = new System.Drawing.Point(105, 128);
            this.txtDatabaseName.Name = "txtDatabaseName";
            this.txtDatabaseName.Size = new System.Drawing.Size(240, 21);
            this.txtDatabaseName.TabIndex = 4;
            // 
            // btnTest
            // 
            this.btnTest.Location = new System.Drawing.Point(253, 190);
            this.btnTest.Name = "btnTest";
            this.btnTest.Size = new System.Drawing.Size(120, 24);
            this.btnTest.TabIndex = 1;
            this.btnTest.Text = "测试连接(&T)";
            this.btnTest.Click += new System.EventHandler(this.btnTest_Click);
            // 
            // UCDatabaseConfiguration
            // 
            this.Controls.Add(this.groupBoxDatabase);
            this.Controls.Add(this.btnTest);
            this.Name = "UCDatabaseConfiguration";
            this.Size = new System.Drawing.Size(389, 273);
            this.groupBoxDatabase.ResumeLayout(false);
            this.groupBoxDatabase.PerformLayout();
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.groupBoxDatabase.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCDatabaseConfiguration_groupBoxDatabase_Text;
            this.labelServer.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCDatabaseConfiguration_labelServer_Text;
            this.checkBoxSSPI.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCDatabaseConfiguration_checkBoxSSPI_Text;
            this.labelUserName.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCDatabaseConfiguration_labelUserName_Text;
            this.labelPassword.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCDatabaseConfiguration_labelPassword_Text;
            this.labelDatabase.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCDatabaseConfiguration_labelDatabase_Text;
            this.btnTest.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCDatabaseConfiguration_btnTest_Text;
        }

        private void checkBoxSSPI_CheckedChanged(object sender, EventArgs e)
        {
            // Windows authentication needs no user name or password.
            this.txtDatabaseUserName.Enabled = !this.checkBoxSSPI.Checked;
            this.txtDatabasePassword.Enabled = !this.checkBoxSSPI.Checked;
        }

        /// <summary>
        /// Server, database and user are trimmed but the password is passed as typed, so spaces in
        /// it are kept; Configure compares and stores it the same way.
        /// </summary>
        private string GetInputConnectionString()
        {
            return Tools.GetConnectionString(this.checkBoxSSPI.Checked, this.txtDatabaseServer.Text.Trim(), this.txtDatabaseName.Text.Trim(),
                this.txtDatabaseUserName.Text.Trim(), this.txtDatabasePassword.Text);
        }

        /// <summary>
        /// Checks run in the order server, database, user, and the first empty field gets focus.
        /// The user name is only required when Windows authentication is off.
        /// </summary>
        private bool CheckInput()
        {
            if (this.txtDatabaseServer.Text.Trim() == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0017);
                this.txtDatabaseServer.Focus();
                return false;
            }
            if (this.txtDatabaseName.Text.Trim() == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0018);
                this.txtDatabaseName.Focus();
                return false;
            }
            if (!this.checkBoxSSPI.Checked && this.txtDatabaseUserName.Text.Trim() == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0019);
                this.txtDatabaseUserName.Focus();
                return false;
            }
            return true;
        }

        private bool TestConnection()
        {
            // The error number filled in by TestDbConnection is not read; only the true or false
            // result is used.
            int errNumber = 0;
            CursorHelper.SetCursorWaiting();
            bool succeed = SqlAccess.TestDbConnection(GetInputConnectionString(), ref errNumber);
            CursorHelper.RestoreCursor();
            return succeed;
        }

        private void btnTest_Click(object sender, EventArgs e)
        {
            if (!CheckInput())
            {
                return;
            }
            if (TestConnection())
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_Configuration.RES_STR_INFO_0020);
            }
            else
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Configuration.RES_STR_INFO_0021);
            }
        }

        #region IConfigurationControl 成员

        public string Title
        {
            get { return UFIDA_Retail_Configuration.RES_STR_INFO_0042; }
        }

        public string HelpText
        {
            get { return UFIDA_Retail_Configuration.RES_STR_INFO_0043; }
        }

        public void LoadConfiguration()
        {
            this.txtDatabaseServer.Text = AppConfig.Instance.DatabaseServer;
            this.checkBoxSSPI.Checked = AppConfig.Instance.SSPIEnabled;
            this.txtDatabaseUserName.Text = AppConfig.Instance.DatabaseUserName;
            this.txtDatabasePassword.Text = AppConfig.Instance.DatabasePassowrd;
            this.txtDatabaseName.Text = AppConfig.Instance.DatabaseName;
            // Setting Checked to the value it already has raises no CheckedChanged event, so the
            // handler is called directly to bring the user and password boxes into line.
            checkBoxSSPI_CheckedChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// A connection that fails is reported and the user may keep it or stay on the page.
        /// </summary>
        public bool Configure()
        {
            if (!CheckInput())
            {
                return false;
            }
            // The question is only asked when the test fails, because || is short-circuited. Any
            // answer other than Yes keeps the wizard on the page; Yes saves the settings even
            // though the connection failed.
            if (!TestConnection() && RetailMessageBox.ShowQuestion(UFIDA_Retail_Configuration.RES_STR_INFO_0022) != DialogResult.Yes)
            {
                return false;
            }

            // Comparing each value with AppConfig means an unchanged page neither writes nor asks
            // for a restart. For example, changing only the database name is enough to enter this
            // branch.
            if (AppConfig.Instance.DatabaseServer != this.txtDatabaseServer.Text.Trim()
                || AppConfig.Instance.SSPIEnabled != this.checkBoxSSPI.Checked
                || AppConfig.Instance.DatabaseUserName != this.txtDatabaseUserName.Text.Trim()
                || AppConfig.Instance.DatabasePassowrd != this.txtDatabasePassword.Text
                || AppConfig.Instance.DatabaseName != this.txtDatabaseName.Text.Trim())
            {
                // Nothing in this class clears this flag, so it stays true for the control's
                // lifetime, even after a later Reset.
                MustRestart = true;

                AppConfig.Instance.DatabaseServer = this.txtDatabaseServer.Text.Trim();
                AppConfig.Instance.SSPIEnabled = this.checkBoxSSPI.Checked;
                AppConfig.Instance.DatabaseUserName = this.txtDatabaseUserName.Text.Trim();
                AppConfig.Instance.DatabasePassowrd = this.txtDatabasePassword.Text;
                AppConfig.Instance.DatabaseName = this.txtDatabaseName.Text.Trim();
            }
            return true;
        }

        /// <summary>
        /// Discards any edits on the page by reloading from AppConfig, which already holds any
        /// values saved by an earlier Configure.
        /// </summary>
        public void Reset()
        {
            LoadConfiguration();
        }

        #endregion

        #region IConfigurationControlRestartable 成员

        public bool NeedRestart
        {
            get { return _needRestart; }
            set { _needRestart = value; }
        }

        public bool MustRestart
        {
            get { return _mustRestart; }
            set { _mustRestart = value; }
        }

        #endregion
    }
}
