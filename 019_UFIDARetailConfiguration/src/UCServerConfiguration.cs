/*
 * Edits the retail client's server connection and store registration settings. On construction it
 * fills the controls from AppConfig.Instance, and Configure writes changed values back, raising
 * MustRestart. SetControlStatus derives the update-server fields, the credential field states and
 * the size of the advanced box from the checkboxes. Its handlers re-run it when those boxes
 * change. Registration goes through UFIDA.Retail.DataExchange.Agent, built each time from the
 * unsaved values on screen. SelectStore logs in with account-set operator credentials and picks a
 * store. CheckServer resolves the registration from a unique code. Both then call ValidateUser.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Security.Cryptography;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Configuration
{
    /// <summary>
    /// Supplies Title, HelpText, Configure and Reset for configuration hosting, plus the
    /// NeedRestart and MustRestart flags.
    /// </summary>
    public class UCServerConfiguration : System.Windows.Forms.UserControl, IConfigurationControlRestartable, IConfigurationControl
    {
        /// <summary>
        /// Backing field for NeedRestart. It starts false and changes only through the property
        /// setter.
        /// </summary>
        private bool _needRestart = false;
        /// <summary>
        /// Backing field for MustRestart. Configure sets it to true when any saved value differs.
        /// Nothing in this control sets it back to false, so once raised it stays raised for the
        /// control's lifetime.
        /// </summary>
        private bool _mustRestart = false;
        /// <summary>
        /// Created lazily by the label mouse handlers. It is separate from the designer-created
        /// toolTip.
        /// </summary>
        private System.Windows.Forms.ToolTip tip;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.TextBox txtWebServerAddress;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox txtWebServerPort;
        private System.Windows.Forms.GroupBox groupBoxServer;
        private System.Windows.Forms.Button btnTest;
        private System.Windows.Forms.ToolTip toolTip;
        private System.Windows.Forms.GroupBox groupBoxProxy;
        private System.Windows.Forms.TextBox txtUpdateServerPort;
        private System.Windows.Forms.CheckBox checkBoxSameServer;
        private System.Windows.Forms.TextBox txtUpdateServerAddress;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.TextBox txtUserID;
        private System.Windows.Forms.TextBox txtRegKey;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Button btnOnlyCode;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.TextBox txtOnlyCode;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.GroupBox groupBox3;
        private System.Windows.Forms.Label label12;
        private System.Windows.Forms.Label label13;
        private System.Windows.Forms.TextBox txtNetworkCredentialDomain;
        private System.Windows.Forms.Label label14;
        private System.Windows.Forms.CheckBox checkBoxNetworkCredential;
        private System.Windows.Forms.TextBox txtNetworkCredentialPassword;
        private System.Windows.Forms.TextBox txtNetworkCredentialUserName;
        private System.Windows.Forms.CheckBox checkBoxSenior;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.TextBox txtSysPasword;
        private System.Windows.Forms.TextBox txtSysUserName;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Button btnSelStore;
        private System.Windows.Forms.TextBox txtStore;
        private System.Windows.Forms.Label label10;

        #region "UIText"
        /// <summary>
        /// Runs after ApplyUIText in the constructor. It replaces the literal Chinese tooltips set
        /// by the designer on the web server address and port boxes with resource strings.
        /// </summary>
        private void CustomApplyUIText()
        {
            this.toolTip.SetToolTip(this.txtWebServerPort, UFIDA_Retail_Configuration.RES_STR_INFO_0055);
            this.toolTip.SetToolTip(this.txtWebServerAddress, UFIDA_Retail_Configuration.RES_STR_INFO_0056);
        }

        /// <summary>
        /// Wired to label3 and label6 only. It shows the label's own current text as its tooltip,
        /// creating the shared ToolTip on first use.
        /// </summary>
        private void lbl_MouseEnter(object sender, System.EventArgs e)
        {
            if (tip == null)
            {
                tip = new ToolTip();
            }
            Label lab = sender as Label;
            tip.SetToolTip(lab, lab.Text);
        }

        /// <summary>
        /// Clears the tooltip text for the label being left, creating the ToolTip if a leave event
        /// somehow arrives before any enter.
        /// </summary>
        private void lbl_MouseLeave(object sender, System.EventArgs e)
        {
            Label lab = sender as Label;
            if (tip == null)
            {
                tip = new ToolTip();
            }
            tip.SetToolTip(lab, "");
        }

        /// <summary>
        /// Swaps the designer's literal captions for localized resource strings. Captions not
        /// listed here keep their designer text, for example label7, label9, label10 and
        /// checkBoxSenior.
        /// </summary>
        private void ApplyUIText()
        {
            this.label1.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_label1_Text;
            this.label2.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_label2_Text;
            this.groupBoxServer.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_groupBoxServer_Text;
            this.label12.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_label12_Text;
            this.label13.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_label13_Text;
            this.label14.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_label14_Text;
            this.checkBoxNetworkCredential.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_checkBoxNetworkCredential_Text;
            this.btnTest.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_btnTest_Text;
            this.groupBoxProxy.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_groupBoxProxy_Text;
            this.checkBoxSameServer.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_checkBoxSameServer_Text;
            this.label4.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_label4_Text;
            this.label5.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_label5_Text;
            this.groupBox2.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_groupBox1_Text;
            this.label3.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_label3_Text;
            this.label6.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_label6_Text;
            this.btnOnlyCode.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCServerConfiguration_btnOnlyCode_Text;

            this.label8.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FormOnlyCode_label1_Text;
        }
        #endregion

        /// <summary>
        /// The order matters. The controls must exist before their captions are set.
        /// LoadConfiguration runs last so that the checkbox handlers it triggers find every control
        /// already created.
        /// </summary>
        public UCServerConfiguration()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

            ApplyUIText();
            CustomApplyUIText();
            LoadConfiguration();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary>
        /// Lays out the server group, with the nested advanced credential box, and the registration
        /// group with the store picker, plus the unique code box. The update-server group, the
        /// older registration group and the quick-registration button are created hidden, and
        /// nothing in this control shows them again.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.label1 = new System.Windows.Forms.Label();
            this.txtWebServerAddress = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.txtWebServerPort = new System.Windows.Forms.TextBox();
            this.groupBoxServer = new System.Windows.Forms.GroupBox();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.label12 = new System.Windows.Forms.Label();
            this.label13 = new System.Windows.Forms.Label();
            this.txtNetworkCredentialDomain = new System.Windows.Forms.TextBox();
            this.label14 = new System.Windows.Forms.Label();
            this.checkBoxNetworkCredential = new System.Windows.Forms.CheckBox();
            this.txtNetworkCredentialPassword = new System.Windows.Forms.TextBox();
            this.txtNetworkCredentialUserName = new System.Windows.Forms.TextBox();
            this.checkBoxSenior = new System.Windows.Forms.CheckBox();
            this.btnTest = new System.Windows.Forms.Button();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.groupBoxProxy = new System.Windows.Forms.GroupBox();
            this.txtUpdateServerPort = new System.Windows.Forms.TextBox();
            this.checkBoxSameServer = new System.Windows.Forms.CheckBox();
            this.txtUpdateServerAddress = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.label3 = new System.Windows.Forms.Label();
            this.txtUserID = new System.Windows.Forms.TextBox();
            this.txtRegKey = new System.Windows.Forms.TextBox();
            this.label6 = new System.Windows.Forms.Label();
            this.btnOnlyCode = new System.Windows.Forms.Button();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.panel1 = new System.Windows.Forms.Panel();
            this.btnSelStore = new System.Windows.Forms.Button();
            this.txtStore = new System.Windows.Forms.TextBox();
            this.label10 = new System.Windows.Forms.Label();
            this.label9 = new System.Windows.Forms.Label();
            this.txtSysPasword = new System.Windows.Forms.TextBox();
            this.txtSysUserName = new System.Windows.Forms.TextBox();
            this.label7 = new System.Windows.Forms.Label();
            this.txtOnlyCode = new System.Windows.Forms.TextBox();
            this.label8 = new System.Windows.Forms.Label();
            this.groupBoxServer.SuspendLayout();
            this.groupBox3.SuspendLayout();
            this.groupBoxProxy.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(10, 23);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(102, 12);
            this.label1.TabIndex = 0;
            this.label1.Text = "服务器地址:";
            this.label1.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // txtWebServerAddress
            // 
            this.txtWebServerAddress.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                | System.Windows.Forms.AnchorStyles.Right)));
            this.txtWebServerAddress.Location = new System.Drawing.Point(119, 20);
            this.txtWebServerAddress.Name = "txtWebServerAddress";
            this.txtWebServerAddress.Size = new System.Drawing.Size(154, 21);
            this.txtWebServerAddress.TabIndex = 0;
            this.toolTip.SetToolTip(this.txtWebServerAddress, "管理端服务器地址。可为域名或IP地址。如：192.168.1.1或www.mydomain.com");
            this.txtWebServerAddress.Leave += new System.EventHandler(this.txtServerAddress_Leave);
            // 
            // label2
            // 
            this.label2.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(279, 23);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(35, 12);
            this.label2.TabIndex = 0;
            this.label2.Text = "端口:";
            // 
            // txtWebServerPort
            // 
            this.txtWebServerPort.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.txtWebServerPort.Location = new System.Drawing.Point(320, 20);
            this.txtWebServerPort.Name = "txtWebServerPort";
            this.txtWebServerPort.Size = new System.Drawing.Size(55, 21);
            this.txtWebServerPort.TabIndex = 1;
            this.toolTip.SetToolTip(this.txtWebServerPort, "管理端网站端口，必须为正整数，范围从1到65535。如8080");
            this.txtWebServerPort.Leave += new System.EventHandler(this.txtServerPort_Leave);
            // 
            // groupBoxServer
            // 
            this.groupBoxServer.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBoxServer.Controls.Add(this.groupBox3);
            this.groupBoxServer.Controls.Add(this.txtWebServerAddress);
            this.groupBoxServer.Controls.Add(this.label1);
            this.groupBoxServer.Controls.Add(this.txtWebServerPort);
            this.groupBoxServer.Controls.Add(this.label2);
            this.groupBoxServer.Location = new System.Drawing.Point(10, 10);
            this.groupBoxServer.Name = "groupBoxServer";
            this.groupBoxServer.Size = new System.Drawing.Size(389, 136);
            this.groupBoxServer.TabIndex = 0;
            this.groupBoxServer.TabStop = false;
            this.groupBoxServer.Text = "零售管理端服务器配置";
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.label12);
            this.groupBox3.Controls.Add(this.label13);
            this.groupBox3.Controls.Add(this.txtNetworkCredentialDomain);
            this.groupBox3.Controls.Add(this.label14);
            this.groupBox3.Controls.Add(this.checkBoxNetworkCredential);
            this.groupBox3.Controls.Add(this.txtNetworkCredentialPassword);
            this.groupBox3.Controls.Add(this.txtNetworkCredentialUserName);
            this.groupBox3.Controls.Add(this.checkBoxSenior);
            this.groupBox3.Location = new System.Drawing.Point(38, 41);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(328, 89);
            this.groupBox3.TabIndex = 18;
            this.groupBox3.TabStop = false;
            // 
            // label12
            // 
            this.label12.Location = new System.Drawing.Point(6, 42);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(52, 16);
            this.label12.TabIndex = 22;
            this.label12.Text = "域:";
            this.label12.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // label13
            // 
            this.label13.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.label13.Location = new System.Drawing.Point(184, 67);
            this.label13.Name = "label13";
            this.label13.Size = new System.Drawing.Size(50, 12);
            this.label13.TabIndex = 23;
            this.label13.Text = "密码:";
            this.label13.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // txtNetworkCredentialDomain
            // 
            this.txtNetworkCredentialDomain.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                | System.Windows.Forms.AnchorStyles.Right)));
            this.txtNetworkCredentialDomain.Enabled = false;
            this.txtNetworkCredentialDomain.Location = new System.Drawing.Point(81, 37);
            this.txtNetworkCredentialDomain.Name = "txtNetworkCredentialDomain";
            this.txtNetworkCredentialDomain.Size = new System.Drawing.Size(241, 21);
            this.txtNetworkCredentialDomain.TabIndex = 19;
            // 
            // label14
            // 
            this.label14.Location = new System.Drawing.Point(10, 64);
            this.label14.Name = "label14";
            this.label14.Size = new System.Drawing.Size(60, 16);
            this.label14.TabIndex = 24;
            this.label14.Text = "用户:";
            this.label14.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // checkBoxNetworkCredential
            // 
            this.checkBoxNetworkCredential.AutoSize = true;
            this.checkBoxNetworkCredential.Location = new System.Drawing.Point(81, 15);
            this.checkBoxNetworkCredential.Name = "checkBoxNetworkCredential";
            this.checkBoxNetworkCredential.Size = new System.Drawing.Size(108, 16);
            this.checkBoxNetworkCredential.TabIndex = 18;
            this.checkBoxNetworkCredential.Text = "启用域用户验证";
            this.checkBoxNetworkCredential.UseVisualStyleBackColor = true;
            this.checkBoxNetworkCredential.CheckedChanged += new System.EventHandler(this.checkBoxEnableProxy_CheckedChanged);
            // 
            // txtNetworkCredentialPassword
            // 
            this.txtNetworkCredentialPassword.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.txtNetworkCredentialPassword.Enabled = false;
            this.txtNetworkCredentialPassword.Location = new System.Drawing.Point(240, 64);
            this.txtNetworkCredentialPassword.Name = "txtNetworkCredentialPassword";
            this.txtNetworkCredentialPassword.PasswordChar = '*';
            this.txtNetworkCredentialPassword.Size = new System.Drawing.Size(82, 21);
            this.txtNetworkCredentialPassword.TabIndex = 21;
            // 
            // txtNetworkCredentialUserName
            // 
            this.txtNetworkCredentialUserName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                | System.Windows.Forms.AnchorStyles.Right)));
            this.txtNetworkCredentialUserName.Enabled = false;
            this.txtNetworkCredentialUserName.Location = new System.Drawing.Point(81, 64);
            this.txtNetworkCredentialUserName.Name = "txtNetworkCredentialUserName";
            this.txtNetworkCredentialUserName.Size = new System.Drawing.Size(97, 21);
            this.txtNetworkCredentialUserName.TabIndex = 20;
            // 
            // checkBoxSenior
            // 
            this.checkBoxSenior.AutoSize = true;
            this.checkBoxSenior.Location = new System.Drawing.Point(12, 0);
            this.checkBoxSenior.Name = "checkBoxSenior";
            this.checkBoxSenior.Size = new System.Drawing.Size(48, 16);
            this.checkBoxSenior.TabIndex = 16;
            this.checkBoxSenior.Text = "高级";
            this.checkBoxSenior.UseVisualStyleBackColor = true;
            this.checkBoxSenior.CheckedChanged += new System.EventHandler(this.checkBoxSenior_CheckedChanged);
            // 
            // btnTest
            // 
            this.btnTest.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnTest.Location = new System.Drawing.Point(304, 238);
            this.btnTest.Name = "btnTest";
            this.btnTest.Size = new System.Drawing.Size(81, 24);
            this.btnTest.TabIndex = 3;
            this.btnTest.Text = "注册(&S)";
            this.btnTest.UseVisualStyleBackColor = true;
            this.btnTest.Click += new System.EventHandler(this.btnTest_Click);
            // 
            // groupBoxProxy
            // 
            this.groupBoxProxy.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBoxProxy.Controls.Add(this.txtUpdateServerPort);
            this.groupBoxProxy.Controls.Add(this.checkBoxSameServer);
            this.groupBoxProxy.Controls.Add(this.txtUpdateServerAddress);
            this.groupBoxProxy.Controls.Add(this.label4);
            this.groupBoxProxy.Controls.Add(this.label5);
            this.groupBoxProxy.Location = new System.Drawing.Point(10, 364);
            this.groupBoxProxy.Name = "groupBoxProxy";
            this.groupBoxProxy.Size = new System.Drawing.Size(389, 81);
            this.groupBoxProxy.TabIndex = 1;
            this.groupBoxProxy.TabStop = false;
            this.groupBoxProxy.Text = "补丁服务器配置";
            this.groupBoxProxy.Visible = false;
            // 
            // txtUpdateServerPort
            // 
            this.txtUpdateServerPort.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.txtUpdateServerPort.Enabled = false;
            this.txtUpdateServerPort.Location = new System.Drawing.Point(320, 45);
            this.txtUpdateServerPort.Name = "txtUpdateServerPort";
            this.txtUpdateServerPort.Size = new System.Drawing.Size(55, 21);
            this.txtUpdateServerPort.TabIndex = 6;
            // 
            // checkBoxSameServer
            // 
            this.checkBoxSameServer.AutoSize = true;
            this.checkBoxSameServer.Checked = true;
            this.checkBoxSameServer.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBoxSameServer.Location = new System.Drawing.Point(21, 20);
            this.checkBoxSameServer.Name = "checkBoxSameServer";
            this.checkBoxSameServer.Size = new System.Drawing.Size(120, 16);
            this.checkBoxSameServer.TabIndex = 3;
            this.checkBoxSameServer.Text = "与后台服务器相同";
            this.checkBoxSameServer.UseVisualStyleBackColor = true;
            this.checkBoxSameServer.CheckedChanged += new System.EventHandler(this.checkBoxCustomUpdateServer_CheckedChanged);
            // 
            // txtUpdateServerAddress
            // 
            this.txtUpdateServerAddress.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                | System.Windows.Forms.AnchorStyles.Right)));
            this.txtUpdateServerAddress.Enabled = false;
            this.txtUpdateServerAddress.Location = new System.Drawing.Point(96, 45);
            this.txtUpdateServerAddress.Name = "txtUpdateServerAddress";
            this.txtUpdateServerAddress.Size = new System.Drawing.Size(165, 21);
            this.txtUpdateServerAddress.TabIndex = 7;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(19, 48);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(71, 12);
            this.label4.TabIndex = 5;
            this.label4.Text = "服务器地址:";
            // 
            // label5
            // 
            this.label5.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(279, 48);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(35, 12);
            this.label5.TabIndex = 0;
            this.label5.Text = "端口:";
            // 
            // groupBox1
            // 
            this.groupBox1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox1.Controls.Add(this.label3);
            this.groupBox1.Controls.Add(this.txtUserID);
            this.groupBox1.Controls.Add(this.txtRegKey);
            this.groupBox1.Controls.Add(this.label6);
            this.groupBox1.Location = new System.Drawing.Point(7, 268);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(389, 82);
            this.groupBox1.TabIndex = 2;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "注册";
            this.groupBox1.Visible = false;
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(3, 23);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(127, 12);
            this.label3.TabIndex = 16;
            this.label3.Text = "门店接口标识:";
            this.label3.TextAlign = System.Drawing.ContentAlignment.TopRight;
            this.label3.MouseLeave += new System.EventHandler(this.lbl_MouseLeave);
            this.label3.MouseEnter += new System.EventHandler(this.lbl_MouseEnter);
            // 
            // txtUserID
            // 
            this.txtUserID.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                | System.Windows.Forms.AnchorStyles.Right)));
            this.txtUserID.Location = new System.Drawing.Point(132, 20);
            this.txtUserID.Name = "txtUserID";
            this.txtUserID.Size = new System.Drawing.Size(243, 21);
            this.txtUserID.TabIndex = 13;
            // 
            // txtRegKey
            // 
            this.txtRegKey.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                | System.Windows.Forms.AnchorStyles.Right)));
            this.txtRegKey.Location = new System.Drawing.Point(132, 47);
            this.txtRegKey.Name = "txtRegKey";
            this.txtRegKey.PasswordChar = '*';
            this.txtRegKey.Size = new System.Drawing.Size(243, 21);
            this.txtRegKey.TabIndex = 14;
            // 
            // label6
            // 
            this.label6.Location = new System.Drawing.Point(1, 50);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(130, 12);
            this.label6.TabIndex = 15;
            this.label6.Text = "门店注册键值:";
            this.label6.TextAlign = System.Drawing.ContentAlignment.TopRight;
            this.label6.MouseLeave += new System.EventHandler(this.lbl_MouseLeave);
            this.label6.MouseEnter += new System.EventHandler(this.lbl_MouseEnter);
            // 
            // btnOnlyCode
            // 
            this.btnOnlyCode.Location = new System.Drawing.Point(159, 238);
            this.btnOnlyCode.Name = "btnOnlyCode";
            this.btnOnlyCode.Size = new System.Drawing.Size(119, 24);
            this.btnOnlyCode.TabIndex = 2;
            this.btnOnlyCode.Text = "唯一码快速注册(&T)";
            this.btnOnlyCode.UseVisualStyleBackColor = true;
            this.btnOnlyCode.Visible = false;
            this.btnOnlyCode.Click += new System.EventHandler(this.btnOnlyCode_Click);
            // 
            // groupBox2
            // 
            this.groupBox2.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox2.Controls.Add(this.panel1);
            this.groupBox2.Controls.Add(this.label9);
            this.groupBox2.Controls.Add(this.txtSysPasword);
            this.groupBox2.Controls.Add(this.txtSysUserName);
            this.groupBox2.Controls.Add(this.label7);
            this.groupBox2.Location = new System.Drawing.Point(10, 150);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(389, 82);
            this.groupBox2.TabIndex = 4;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "注册";
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.btnSelStore);
            this.panel1.Controls.Add(this.txtStore);
            this.panel1.Controls.Add(this.label10);
            this.panel1.Location = new System.Drawing.Point(12, 47);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(354, 29);
            this.panel1.TabIndex = 29;
            // 
            // btnSelStore
            // 
            this.btnSelStore.Location = new System.Drawing.Point(317, 3);
            this.btnSelStore.Name = "btnSelStore";
            this.btnSelStore.Size = new System.Drawing.Size(31, 22);
            this.btnSelStore.TabIndex = 31;
            this.btnSelStore.Text = "...";
            this.btnSelStore.UseVisualStyleBackColor = true;
            this.btnSelStore.Click += new System.EventHandler(this.btnSelStore_Click);
            // 
            // txtStore
            // 
            this.txtStore.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                | System.Windows.Forms.AnchorStyles.Right)));
            this.txtStore.Location = new System.Drawing.Point(107, 3);
            this.txtStore.Name = "txtStore";
            this.txtStore.ReadOnly = true;
            this.txtStore.Size = new System.Drawing.Size(207, 21);
            this.txtStore.TabIndex = 29;
            // 
            // label10
            // 
            this.label10.Location = new System.Drawing.Point(3, 6);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(102, 19);
            this.label10.TabIndex = 30;
            this.label10.Text = "注册门店:";
            this.label10.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // label9
            // 
            this.label9.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.label9.Location = new System.Drawing.Point(223, 23);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(50, 12);
            this.label9.TabIndex = 25;
            this.label9.Text = "密码:";
            this.label9.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // txtSysPasword
            // 
            this.txtSysPasword.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.txtSysPasword.Location = new System.Drawing.Point(281, 20);
            this.txtSysPasword.Name = "txtSysPasword";
            this.txtSysPasword.PasswordChar = '*';
            this.txtSysPasword.Size = new System.Drawing.Size(82, 21);
            this.txtSysPasword.TabIndex = 24;
            this.toolTip.SetToolTip(this.txtSysPasword, "请使用管理端账套操作员密码");
            // 
            // txtSysUserName
            // 
            this.txtSysUserName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                | System.Windows.Forms.AnchorStyles.Right)));
            this.txtSysUserName.Location = new System.Drawing.Point(119, 20);
            this.txtSysUserName.Name = "txtSysUserName";
            this.txtSysUserName.Size = new System.Drawing.Size(97, 21);
            this.txtSysUserName.TabIndex = 16;
            this.toolTip.SetToolTip(this.txtSysUserName, "请使用管理端账套操作员登录");
            // 
            // label7
            // 
            this.label7.Location = new System.Drawing.Point(7, 23);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(110, 12);
            this.label7.TabIndex = 17;
            this.label7.Text = "管理端账套操作员:";
            this.label7.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // txtOnlyCode
            // 
            this.txtOnlyCode.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                | System.Windows.Forms.AnchorStyles.Right)));
            this.txtOnlyCode.Location = new System.Drawing.Point(134, 342);
            this.txtOnlyCode.Name = "txtOnlyCode";
            this.txtOnlyCode.Size = new System.Drawing.Size(256, 21);
            this.txtOnlyCode.TabIndex = 14;
            // 
            // label8
            // 
            this.label8.Location = new System.Drawing.Point(17, 345);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(110, 12);
            this.label8.TabIndex = 15;
            this.label8.Text = "唯一码:";
            this.label8.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // UCServerConfiguration
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.txtOnlyCode);
            this.Controls.Add(this.label8);
            this.Controls.Add(this.groupBox2);
            this.Controls.Add(this.btnOnlyCode);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.groupBoxServer);
            this.Controls.Add(this.btnTest);
            this.Controls.Add(this.groupBoxProxy);
            this.Name = "UCServerConfiguration";
            this.Padding = new System.Windows.Forms.Padding(10);
            this.Size = new System.Drawing.Size(409, 458);
            this.groupBoxServer.ResumeLayout(false);
            this.groupBoxServer.PerformLayout();
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            this.groupBoxProxy.ResumeLayout(false);
            this.groupBoxProxy.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion

        /// <summary>
        /// Also called by Reset, so every enabled state it touches is set explicitly in both
        /// directions. Setting a checkbox's Checked fires its CheckedChanged handler only when the
        /// value actually changes, which is why SetControlStatus is still called directly below.
        /// </summary>
        public void LoadConfiguration()
        {
            txtWebServerAddress.Text = AppConfig.Instance.WebServerAddress;
            txtWebServerPort.Text = AppConfig.Instance.WebServerPort.ToString();
            checkBoxNetworkCredential.Checked = AppConfig.Instance.NetworkCredentialEnabled;
            txtNetworkCredentialDomain.Text = AppConfig.Instance.NetworkCredentialDomain;
            txtNetworkCredentialUserName.Text = AppConfig.Instance.NetworkCredentialUserName;
            txtNetworkCredentialPassword.Text = AppConfig.Instance.NetworkCredentialPassword;

            checkBoxSameServer.Checked = AppConfig.Instance.UseWebServerForUpdate;
            txtUpdateServerAddress.Text = AppConfig.Instance.UpdateServerAddress;
            txtUpdateServerPort.Text = AppConfig.Instance.UpdateServerPort.ToString();

            // Runs after the stored update-server address and port are put in the boxes, and
            // overwrites them. With the same-server box checked it copies the web server address
            // and port. Otherwise it uses the host part of the database server and port 80.
            SetControlStatus();

            string uid = AppConfig.Instance.UserName;
            if (uid == null)
            {
                uid = System.Environment.UserName;
            }

            txtUserID.Text = AppConfig.Instance.UserId;
            txtRegKey.Text = AppConfig.Instance.RegKey;

            txtOnlyCode.Text = AppConfig.Instance.OnlyCode;

            // 回显已选择的门店
            txtStore.Text = AppConfig.Instance.StoreName;
            // 之前的版本SmartClient.exe.config没存配置的门店名称 先从账套参数中取给他回显 下次再进零售配置工具就有了
            if (txtStore.Text.Equals("") || (!AppConfig.Instance.IsLocalDatabase() && !AppConfig.Instance.UseDataService))
            {
                // Whenever the client is neither on a local database nor using the data service,
                // the system parameter wins, even if a store name is already stored.
                txtStore.Text = UFIDA.Retail.Common.Tools.GetStringSysPara("StoreName");
            }

            if (!AppConfig.Instance.IsLocalDatabase() && !AppConfig.Instance.UseDataService)
            {
                //管理端和零售分开部署，禁用注册和唯一码等
                this.txtUserID.Enabled = false;
                this.txtRegKey.Enabled = false;
                this.btnTest.Enabled = false;
                this.btnOnlyCode.Enabled = false;
                this.txtOnlyCode.Enabled = false;
                btnSelStore.Enabled = false;
                txtSysUserName.Enabled = false;
                txtSysPasword.Enabled = false;
            }
            else
            {
                // The else branch re-enables every registration control. A previous call through
                // Reset may have disabled them under a different deployment state.
                this.txtUserID.Enabled = true;
                this.txtRegKey.Enabled = true;
                this.btnTest.Enabled = true;
                this.btnOnlyCode.Enabled = true;
                this.txtOnlyCode.Enabled = true;
                btnSelStore.Enabled = true;
                txtSysUserName.Enabled = true;
                txtSysPasword.Enabled = true;
            }

        }

        /// <summary>
        /// Credential text boxes follow the domain-credential checkbox. A local database forces and
        /// locks the same-server option. Assigning Checked = true below can re-enter this method
        /// through checkBoxCustomUpdateServer_CheckedChanged. On re-entry the box is already
        /// checked, so that assignment changes nothing and the recursion stops after one level.
        /// </summary>
        private void SetControlStatus()
        {
            txtNetworkCredentialDomain.Enabled = checkBoxNetworkCredential.Checked;
            txtNetworkCredentialUserName.Enabled = checkBoxNetworkCredential.Checked;
            txtNetworkCredentialPassword.Enabled = checkBoxNetworkCredential.Checked;

            // 本地安装的时候，默认WebService和Server
            if (Tools.IsLocalDatabase(AppConfig.Instance.DatabaseServer))
            {
                checkBoxSameServer.Checked = true;
                checkBoxSameServer.Enabled = false;
            }
            else
            {
                checkBoxSameServer.Enabled = true;
            }

            if (checkBoxSameServer.Checked)
            {
                txtUpdateServerAddress.Text = txtWebServerAddress.Text.Trim();
                txtUpdateServerPort.Text = txtWebServerPort.Text.Trim();
            }
            else
            {
                string updateServer = GetUpdateServer();
                txtUpdateServerAddress.Text = updateServer;
                txtUpdateServerPort.Text = "80";
            }

            // The advanced box mirrors the credential checkbox, so saved credentials reopen the
            // advanced area. checkBoxSeniorChecked is called directly because the assignment
            // raises CheckedChanged only when the value changes.
            checkBoxSenior.Checked = checkBoxNetworkCredential.Checked;
            checkBoxSeniorChecked();

        }

        /// <summary>
        /// Splits the configured database server name on backslash or forward slash and keeps the
        /// first piece. "SRV\INST" gives "SRV", "SRV/x" gives "SRV", a plain "SRV" stays as it is,
        /// and an empty string yields an empty string.
        /// </summary>
        private string GetUpdateServer()
        {
            string removeServer = AppConfig.Instance.DatabaseServer;

            char[] seperator = { '\\', '/' };
            string[] servers = removeServer.Split(seperator);

            return servers[0];
        }

        #region IConfigurationControl 成员

        /// <summary>
        /// Caption for this configuration page, taken from resources.
        /// </summary>
        public string Title
        {
            get
            {
                return UFIDA_Retail_Configuration.RES_STR_INFO_0046;
            }
        }

        /// <summary>
        /// Returns false only when CheckInput rejects a field. Otherwise it compares three
        /// independent groups against AppConfig.Instance: server settings, user ID with
        /// registration key, and unique code. Each group that differs is written back and raises
        /// MustRestart. Groups that match are left untouched.
        /// </summary>
        public bool Configure()
        {
            bool inputCheck = CheckInput();
            if (!inputCheck)
            {
                return false;
            }

            // The Convert.ToInt32 calls rely on CheckInput having parsed the web port. The update
            // port is parsed there only when the same-server box is cleared. Otherwise it holds
            // text copied from the web port by SetControlStatus or the Leave handlers.
            if (AppConfig.Instance.WebServerAddress != txtWebServerAddress.Text.Trim()
                || AppConfig.Instance.WebServerPort != System.Convert.ToInt32(txtWebServerPort.Text.Trim())
                || AppConfig.Instance.NetworkCredentialEnabled != checkBoxNetworkCredential.Checked
                || AppConfig.Instance.NetworkCredentialDomain != txtNetworkCredentialDomain.Text.Trim()
                || AppConfig.Instance.NetworkCredentialUserName != txtNetworkCredentialUserName.Text.Trim()
                || AppConfig.Instance.NetworkCredentialPassword != txtNetworkCredentialPassword.Text.Trim()

                || AppConfig.Instance.UseWebServerForUpdate != checkBoxSameServer.Checked
                || AppConfig.Instance.UpdateServerAddress != txtUpdateServerAddress.Text.Trim()
                || AppConfig.Instance.UpdateServerPort != System.Convert.ToInt32(txtUpdateServerPort.Text.Trim()))
            {
                MustRestart = true;

                AppConfig.Instance.WebServerAddress = txtWebServerAddress.Text.Trim();
                AppConfig.Instance.WebServerPort = System.Convert.ToInt32(txtWebServerPort.Text.Trim());

                AppConfig.Instance.NetworkCredentialEnabled = checkBoxNetworkCredential.Checked;
                AppConfig.Instance.NetworkCredentialDomain = txtNetworkCredentialDomain.Text.Trim();
                AppConfig.Instance.NetworkCredentialUserName = txtNetworkCredentialUserName.Text.Trim();
                AppConfig.Instance.NetworkCredentialPassword = txtNetworkCredentialPassword.Text.Trim();

                AppConfig.Instance.UseWebServerForUpdate = checkBoxSameServer.Checked;
                AppConfig.Instance.UpdateServerAddress = txtUpdateServerAddress.Text.Trim();
                AppConfig.Instance.UpdateServerPort = System.Convert.ToInt32(txtUpdateServerPort.Text.Trim());
            }

            // Compared after trimming, so values that differ only in surrounding spaces count as
            // equal.
            if (AppConfig.Instance.UserId != txtUserID.Text.Trim()
                || AppConfig.Instance.RegKey != txtRegKey.Text.Trim())
            {
                MustRestart = true;

                AppConfig.Instance.UserId = txtUserID.Text.Trim();
                AppConfig.Instance.RegKey = txtRegKey.Text.Trim();
            }

            // The store name is saved here only together with a changed unique code. SelectStore
            // also writes StoreName to AppConfig directly when validation passes.
            if (AppConfig.Instance.OnlyCode != txtOnlyCode.Text.Trim())
            {
                MustRestart = true;

                AppConfig.Instance.OnlyCode = txtOnlyCode.Text.Trim();
                AppConfig.Instance.StoreName = txtStore.Text.Trim();
            }

            return true;
        }

        /// <summary>
        /// Checks run in a fixed order. At the first failure it shows a resource warning, moves
        /// focus (selecting the text where the value is malformed) and returns false. The web port
        /// must be non-empty and parse as Int32.
        /// </summary>
        private bool CheckInput()
        {
            //check wehservice input
            if (txtWebServerPort.Text.Trim() == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0030);
                txtWebServerPort.Focus();
                return false;
            }
            try
            {
                Convert.ToInt32(txtWebServerPort.Text.Trim());
            }
            catch
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0031);
                txtWebServerPort.SelectAll();
                txtWebServerPort.Focus();
                return false;
            }

            // The user ID is optional. An empty value passes, but any non-empty value must parse
            // as a Guid, so "abc" fails while a hyphenated 36-character GUID passes.
            try
            {
                string userID = this.txtUserID.Text.Trim();
                if (!string.IsNullOrEmpty(userID))
                {
                    new Guid(userID);
                }
            }
            catch
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0032);
                txtUserID.SelectAll();
                txtUserID.Focus();
                return false;
            }

            // The update server address and port are validated only when the user has chosen a
            // separate update server.
            if (!checkBoxSameServer.Checked)
            {
                if (txtUpdateServerAddress.Text.Trim() == "")
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0033);
                    txtUpdateServerAddress.Focus();
                    return false;
                }

                if (txtUpdateServerPort.Text.Trim() == "")
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0034);
                    txtUpdateServerPort.Focus();
                    return false;
                }
                try
                {
                    Convert.ToInt32(txtUpdateServerPort.Text.Trim());
                }
                catch
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0035);
                    txtUpdateServerPort.SelectAll();
                    txtUpdateServerPort.Focus();
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Discards any unsaved edits by reloading every control from AppConfig.Instance.
        /// </summary>
        public void Reset()
        {
            LoadConfiguration();
        }

        public string HelpText
        {
            get
            {
                return UFIDA_Retail_Configuration.RES_STR_INFO_0047;
            }
        }

        #endregion

        /// <summary>
        /// Wired to checkBoxNetworkCredential despite its name. It re-derives all dependent control
        /// states.
        /// </summary>
        private void checkBoxEnableProxy_CheckedChanged(object sender, System.EventArgs e)
        {
            SetControlStatus();
        }

        /// <summary>
        /// Validates the input, then requires a selected store and a non-empty unique code before
        /// asking the server for the registration bound to that code.
        /// </summary>
        private void btnTest_Click(object sender, System.EventArgs e)
        {

            bool inputCheck = CheckInput();
            if (!inputCheck)
            {
                return;
            }
             //门店
            string store = txtStore.Text.Trim();
            if (string.IsNullOrEmpty(store))
            {
                RetailMessageBox.ShowInformation("请先选择注册门店！");
                return;
            }

            string uniqueCode = txtOnlyCode.Text.Trim();
            if (string.IsNullOrEmpty(uniqueCode))
            {
                RetailMessageBox.ShowInformation("请先选择注册门店！");
                return;
            }

            CheckServer();
        }

        /// <summary>
        /// Builds the Agent from the values currently on screen, not the saved ones, so unsaved
        /// edits are what get tested. The returned user ID and key are put in the text boxes before
        /// validation, so they stay filled even if validation then fails. They are persisted only
        /// when Configure runs.
        /// </summary>
        private void CheckServer()
        {
            string userId = string.Empty;
            string regKey = string.Empty;
            string uniqueCode = txtOnlyCode.Text.Trim();

            UFIDA.Retail.DataExchange.Agent agentApi = new UFIDA.Retail.DataExchange.Agent();
            agentApi.RemoteHost = string.Format("http://{0}:{1}", txtWebServerAddress.Text.Trim(), txtWebServerPort.Text.Trim());
            agentApi.ProxyDomain = txtNetworkCredentialDomain.Text.Trim();
            agentApi.ProxyUser = txtNetworkCredentialUserName.Text.Trim();
            agentApi.ProxyPwd = txtNetworkCredentialPassword.Text.Trim();
            agentApi.EnableProxy = checkBoxNetworkCredential.Checked;
            // The UI culture comes from the system parameter "UICultureName" rather than from this
            // control.
            agentApi.UICultureName = UFIDA.Retail.Common.Tools.GetStringSysPara("UICultureName");
            try
            {
                bool isSuccessed = agentApi.GetRegisteInfo(uniqueCode, ref userId, ref regKey);
                if (!isSuccessed)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_Configuration.RES_STR_INFO_0002);
                    return;
                }

                // A successful call can still return empty values. Both must be present before
                // validation is attempted.
                if (string.IsNullOrEmpty(userId) || string.IsNullOrEmpty(regKey))
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_Configuration.RES_STR_INFO_0003);
                    return;
                }

                txtUserID.Text = userId;
                txtRegKey.Text = regKey;

                string xmlResult = agentApi.ValidateUser(userId, regKey, AppConfig.Instance.UseDataService);
                System.Xml.XmlDocument docLogin = new System.Xml.XmlDocument();
                // A null resolver stops the XML parser from fetching external DTDs or entities
                // named in the server reply.
                docLogin.XmlResolver = null;
                docLogin.LoadXml(xmlResult);
                // If either attribute is missing, indexing returns null and reading Value throws.
                // The catch below reports that as a generic error with the exception message.
                string pass = docLogin.DocumentElement.Attributes["pass"].Value;
                string desc = docLogin.DocumentElement.Attributes["desc"].Value;

                // The server's own description text is shown either way. Only the string "1"
                // counts as passed.
                if (pass == "1")
                {
                    RetailMessageBox.ShowInformation(desc);
                }
                else
                {
                    RetailMessageBox.ShowWarning(desc);
                }

            }
            catch (System.Exception ex)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Configuration.RES_STR_INFO_0036 +
                    ex.Message);
            }
        }

        /// <summary>
        /// Tests plain HTTP reachability of the entered web server with the entered credentials,
        /// showing a wait cursor during the blocking call. The result is reported with resource
        /// messages.
        /// </summary>
        private void CheckWebServer()
        {
            string serverAddress = txtWebServerAddress.Text.Trim();
            int serverPort = Convert.ToInt32(txtWebServerPort.Text.Trim());
            string url = string.Format("http://{0}:{1}", serverAddress, serverPort);
            bool enableProxy = checkBoxNetworkCredential.Checked;
            string proxyDomain = txtNetworkCredentialDomain.Text.Trim();
            string proxyUser = txtNetworkCredentialUserName.Text.Trim();
            string proxyPassword = txtNetworkCredentialPassword.Text.Trim();

            CursorHelper.SetCursorWaiting();
            bool succeed = Tools.TestWebConnnection(url, enableProxy, proxyUser, proxyPassword, proxyDomain);
            CursorHelper.RestoreCursor();

            if (!succeed)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Configuration.RES_STR_INFO_0037);
                return;
            }

            RetailMessageBox.ShowInformation(UFIDA_Retail_Configuration.RES_STR_INFO_0016);
        }

        /// <summary>
        /// Wired to checkBoxSameServer. Toggling it recomputes the update-server address and port.
        /// </summary>
        private void checkBoxCustomUpdateServer_CheckedChanged(object sender, System.EventArgs e)
        {
            SetControlStatus();
        }

        /// <summary>
        /// Keeps the update-server address in step with the web server address, but only when focus
        /// leaves the address box and only while the same-server box is checked.
        /// </summary>
        private void txtServerAddress_Leave(object sender, System.EventArgs e)
        {
            if (checkBoxSameServer.Checked)
            {
                txtUpdateServerAddress.Text = txtWebServerAddress.Text.Trim();
            }
        }

        /// <summary>
        /// Same synchronisation for the port, taking the trimmed web port text.
        /// </summary>
        private void txtServerPort_Leave(object sender, System.EventArgs e)
        {
            if (checkBoxSameServer.Checked)
            {
                txtUpdateServerPort.Text = txtWebServerPort.Text.Trim();
            }
        }


        #region IConfigurationControlRestartable 成员

        /// <summary>
        /// Exposed restart hint. This control only ever reads or writes it through this property.
        /// </summary>
        public bool NeedRestart
        {
            get
            {
                return _needRestart;
            }
            set
            {
                _needRestart = value;
            }
        }

        /// <summary>
        /// Set to true by Configure when any persisted value changes.
        /// </summary>
        public bool MustRestart
        {
            get
            {
                return _mustRestart;
            }
            set
            {
                _mustRestart = value;
            }
        }

        #endregion

        /// <summary>
        /// Opens FormOnlyCode with the current connection settings. On OK it copies the returned
        /// user ID and registration key into the registration boxes and moves focus to the register
        /// button. The button itself is created hidden by the designer.
        /// </summary>
        private void btnOnlyCode_Click(object sender, System.EventArgs e)
        {
            FormOnlyCode formOnlyCode = new FormOnlyCode();
            formOnlyCode.RemoteHost = string.Format("http://{0}:{1}", txtWebServerAddress.Text.Trim(), txtWebServerPort.Text.Trim());
            formOnlyCode.ProxyDomain = txtNetworkCredentialDomain.Text.Trim();
            formOnlyCode.ProxyUser = txtNetworkCredentialUserName.Text.Trim();
            formOnlyCode.ProxyPwd = txtNetworkCredentialPassword.Text.Trim();
            formOnlyCode.EnableProxy = checkBoxNetworkCredential.Checked;
            if (formOnlyCode.ShowDialog() == DialogResult.OK)
            {
                txtUserID.Text = formOnlyCode.UserID.Trim();
                txtRegKey.Text = formOnlyCode.RegKey.Trim();
                this.btnTest.Focus();
            }
        }

        /// <summary>
        /// Reapplies the advanced-area layout whenever the advanced box is toggled.
        /// </summary>
        private void checkBoxSenior_CheckedChanged(object sender, System.EventArgs e)
        {
            checkBoxSeniorChecked();
        }


        /// <summary>
        /// Height 89 is the designer height and shows the domain row at y 37 and the user and
        /// password row at y 64. Height 25 leaves room only for the header checkbox, so those rows
        /// are clipped from view rather than removed. The credential checkbox is hidden as well, so
        /// it can only be changed after ticking the advanced box.
        /// </summary>
        private void checkBoxSeniorChecked()
        {
            if (checkBoxSenior.Checked)
            {
                checkBoxNetworkCredential.Visible = true;
                groupBox3.Height = 89;

            }
            else
            {
                checkBoxNetworkCredential.Visible = false;
                groupBox3.Height = 25;
            }
        }

        /// <summary>
        /// 选择注册门店
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnSelStore_Click(object sender, System.EventArgs e)
        {
            //账套操作员登录名和密码
            if (txtSysUserName.Text.Equals("") || txtSysPasword.Text.Equals(""))
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_Configuration.RES_STR_INFO_0060);
                return;
            }

            // Operator credentials are checked first. CheckInput then runs because SelectStore
            // builds the server URL from the port text.
            bool inputCheck = CheckInput();
            if (!inputCheck)
            {
                return;
            }
        
            // The result is ignored. SelectStore already shows its own message on every failure
            // path except a cancelled store dialog.
            if (!SelectStore())
            {
            }
        }


        /// <summary>
        /// 获取门店数据并注册门店
        /// </summary>
        /// <returns></returns>
        private bool SelectStore()
        {
            // Returns true only when a store is picked and ValidateUser passes. Every failure path
            // returns false after showing a message, except cancelling the store dialog, which
            // returns false silently.
            DataSet ds = new DataSet();

            string userName = txtSysUserName.Text;
            string password = txtSysPasword.Text;
            string userID = string.Empty;
            string regKey = string.Empty;
            string onlyCode = string.Empty;


            UFIDA.Retail.DataExchange.Agent agentApi = new UFIDA.Retail.DataExchange.Agent();
            agentApi.RemoteHost = string.Format("http://{0}:{1}", txtWebServerAddress.Text.Trim(), txtWebServerPort.Text.Trim());
            agentApi.ProxyDomain = txtNetworkCredentialDomain.Text.Trim();
            agentApi.ProxyUser = txtNetworkCredentialUserName.Text.Trim();
            agentApi.ProxyPwd = txtNetworkCredentialPassword.Text.Trim();
            agentApi.EnableProxy = checkBoxNetworkCredential.Checked;
            agentApi.UICultureName = UFIDA.Retail.Common.Tools.GetStringSysPara("UICultureName");

            try
            {
                string message = string.Empty;
                int index = 0;

                DialogResult result;

                // The password is sent encrypted. The user name is first wrapped in a small XML
                // element that carries the online flag, then encrypted as a whole. Example: user
                // "admin" with UseDataService true gives "<Data UserName='admin' fbitOnLine='1'/>"
                // before encryption.
                password = DESCryptoServiceHelper.Encrypt(password);

                string modeStr = string.Format("<Data UserName='{0}' fbitOnLine='{1}'/>", userName, Convert.ToInt32(AppConfig.Instance.UseDataService).ToString());
                userName = DESCryptoServiceHelper.Encrypt(modeStr);

                bool isSuccessed = agentApi.GetRegisteInfos(userName, password, ref message, ref ds);
                if (!isSuccessed)
                {
                    RetailMessageBox.ShowInformation(message);
                    return false;
                }
                else
                {
                    // A null data set or an empty first table means no stores. A data set without
                    // any table makes Tables[0] throw, which the catch below reports.
                    if (ds == null || ds.Tables[0].Rows.Count <= 0)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_Configuration.RES_STR_INFO_0002);
                        return false;
                    }
                    // With a single store it is taken directly at index 0. With several,
                    // FormSelectStore lets the user choose, and its iSelectedIndex gives the row.
                    if (ds.Tables[0].Rows.Count == 1)
                    {
                        result = DialogResult.OK;
                        index = 0;
                    }
                    else
                    {
                        FormSelectStore frmSelectStore = new FormSelectStore(ref ds);
                        result = frmSelectStore.ShowDialog(this);
                        System.Threading.Thread.Sleep(200);
                        index = frmSelectStore.iSelectedIndex;
                    }
                    if (result == DialogResult.OK)
                    {
                        userID = Tools.GetStringColumnValue(ds.Tables[0].Rows[index]["userId"]);
                        regKey = Tools.GetStringColumnValue(ds.Tables[0].Rows[index]["regKey"]);
                        // The unique code box is filled before the checks below. A later failure
                        // still leaves the new code on screen, and Configure would save it.
                        txtOnlyCode.Text = Tools.GetStringColumnValue(ds.Tables[0].Rows[index]["onlyCode"]);

                        if (string.IsNullOrEmpty(userID) || string.IsNullOrEmpty(regKey))
                        {
                            RetailMessageBox.ShowInformation(UFIDA_Retail_Configuration.RES_STR_INFO_0003);
                            return false;
                        }

                        if (string.IsNullOrEmpty(txtOnlyCode.Text))
                        {
                            RetailMessageBox.ShowInformation("该门店没有唯一码！");
                            return false;
                        }

                        txtUserID.Text = userID;
                        txtRegKey.Text = regKey;

                        string xmlResult = agentApi.ValidateUser(userID, regKey, AppConfig.Instance.UseDataService);
                        System.Xml.XmlDocument docLogin = new System.Xml.XmlDocument();
                        docLogin.XmlResolver = null;
                        docLogin.LoadXml(xmlResult);
                        string pass = docLogin.DocumentElement.Attributes["pass"].Value;
                        string desc = docLogin.DocumentElement.Attributes["desc"].Value;

                        // On success the store name goes straight into AppConfig.Instance, before
                        // Configure runs. Configure writes it again only when the unique code also
                        // changed.
                        if (pass == "1")
                        {
                            txtStore.Text = Tools.GetStringColumnValue(ds.Tables[0].Rows[index]["fchrStoreName"]);
                            AppConfig.Instance.StoreName = txtStore.Text;
                            RetailMessageBox.ShowInformation(desc);

                            return true;
                        }
                        else
                        {
                            RetailMessageBox.ShowWarning(desc);
                            return false;
                        }
                    }
                }
                // Reached only when the store dialog returns something other than OK.
                return false;

            }
            catch (System.Exception ex)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Configuration.RES_STR_INFO_0036 +
                    ex.Message);
                return false;
            }

        }


        /// <summary>
        /// Builds one new row for sourceTable. Each column is taken from row1 when row1's table has
        /// a column of that name, otherwise from row2, and is left at its default when neither has
        /// it. The row is then added to sourceTable.
        /// </summary>
        private void FillDataTable(ref DataTable sourceTable, DataRow row1, DataRow row2)
        {
            DataRow sourceRow = sourceTable.NewRow();
            foreach (DataColumn col in sourceTable.Columns)
            {
                if (row1.Table.Columns.Contains(col.ColumnName))
                {
                    sourceRow[col] = row1[col.ColumnName];
                }
                else if (row2.Table.Columns.Contains(col.ColumnName))
                {
                    sourceRow[col] = row2[col.ColumnName];
                }
            }
            sourceTable.Rows.Add(sourceRow);
        }
    }
}
