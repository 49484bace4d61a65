/*
 * Hosts a settings form for the encryption server address, optional hot-standby master and backup
 * servers, the monitoring service, and licensing files. On load it reads stored settings through
 * Set and shows the state from Set.GetServiceState in the status bar and on the start and stop
 * buttons. It also pings the encryption server asynchronously, so the second status panel is
 * filled in later by a callback. The export and activation-import paths refuse to run unless the
 * service reports state 1; they then call License to read hardware and anti-transfer codes or to
 * push activation data. Files pass through two shared dialogs, GUID-named temp folders and the
 * CZip wrapper. The SupportHotStandby app setting, read once in the constructor, decides whether
 * the hot-standby controls are shown.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.ServiceProcess;
using System.Net;
using System.Net.NetworkInformation;

using JALRORO.U8DRP.Tools.DogMonitorSet;
using JALRORO.U8DRP.Tools.Setting.DogMonitorSet;
using U8Licence;

using U8Authorize;

namespace JALRORO.U8DRP.Tools.Setting.DogMonitorSet
{
	/// <summary>
	/// 加密监听服务设置窗体。
	/// </summary>
	public class DogSet : System.Windows.Forms.Form
	{



 
        private System.Windows.Forms.StatusBar statusBar1;
        private System.Windows.Forms.StatusBarPanel statusBarPanel1;
        /// <summary>
        /// Shows the monitoring service state text; InitState, btnStart_Click and btnStop_Click
        /// write it.
        /// </summary>
        private System.Windows.Forms.StatusBarPanel sbpState;
        private System.Windows.Forms.TabControl tabControl1;
        private System.Windows.Forms.TabPage tabPage1;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Button btnTest;
        private System.Windows.Forms.Button btnStart;
        private System.Windows.Forms.Button btnStop;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.TextBox txtDogServer;
        private System.Windows.Forms.Button btnSave;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.RichTextBox rtbNotices;
        private TabPage tabPage2;
        private ToolTip toolTip1;

        /// <summary>
        /// Shared by both export paths. ExportHardcode replaces its Filter with a zip filter and
        /// sets a default name, and that filter stays set for any later use of this dialog.
        /// </summary>
        private SaveFileDialog dlgSaveExportFile;
        /// <summary>
        /// Shared by both file pickers; InitImportFileDialog presets its folder, file name and
        /// filter index from the path already typed in a text box.
        /// </summary>
        private OpenFileDialog dlgOpenImportFile;
        private GroupBox groupBox3;
        private Button btSelectedFile;
        private TextBox txtActivatedFilePath;
        private Button btImportActivatedFile;
        private Button btExportHardCode;
        private Label label3;
        private CheckBox chkHotStandby;
        private Label label2;
        private TextBox txtSlaverServer;
        private GroupBox groupBox4;
        private Button btSelectedFile1;
        private TextBox txtActivatedFilePath1;
        private Button btImportActivatedFile1;
        private Button btExportHardCode1;
        /// <summary>
        /// Filled only by TestServerCompletedCallback once the asynchronous ping finishes;
        /// InitServerState clears it first.
        /// </summary>
        private StatusBarPanel sbpServerState;
		private StatusBarPanel statusBarPanel2;
        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components;


        private TextBox txtMasterServer;
        private Label label4;
        private Button btSelectedAuthFile;
        private TextBox txtAuthFilePath;
        private Button btImportAuthFile;
        private Label label5;
        private Button btExportLocalHardCode1;
        private Button btExportLocalHardCode;
        private GroupBox groupBox5;

        /// <summary>
        /// Set once by HideHotStandbySetting in the constructor; when true,
        /// GetHotStandbySupportedFlag reports false whatever the checkbox holds.
        /// </summary>
        private bool _hideHotStandby = false;

		/// <summary>
		/// Builds the controls, applies the SupportHotStandby setting, then takes the advanced tab
		/// out of the tab control; SetAdvPageEnable can put it back because the page object is kept
		/// in tabPage2.
		/// </summary>
		public DogSet()
		{
			//
			// Windows 窗体设计器支持所必需的
			//
			InitializeComponent();

            //隐藏双机热备配置项
            this.HideHotStandbySetting();
            // The page was added to tabControl1 by InitializeComponent, so it must be removed
            // here, after that call.
            this.tabControl1.TabPages.Remove(this.tabPage2);
		}

		/// <summary>
		/// 清理所有正在使用的资源。
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Managed components such as toolTip1 are disposed only on an explicit dispose, not
			// from a finalizer.
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows 窗体设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DogSet));
            this.statusBar1 = new System.Windows.Forms.StatusBar();
            this.statusBarPanel1 = new System.Windows.Forms.StatusBarPanel();
            this.sbpState = new System.Windows.Forms.StatusBarPanel();
            this.statusBarPanel2 = new System.Windows.Forms.StatusBarPanel();
            this.sbpServerState = new System.Windows.Forms.StatusBarPanel();
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.txtMasterServer = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.txtSlaverServer = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.chkHotStandby = new System.Windows.Forms.CheckBox();
            this.label2 = new System.Windows.Forms.Label();
            this.btnTest = new System.Windows.Forms.Button();
            this.btnStart = new System.Windows.Forms.Button();
            this.btnStop = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.label11 = new System.Windows.Forms.Label();
            this.txtDogServer = new System.Windows.Forms.TextBox();
            this.btnSave = new System.Windows.Forms.Button();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.rtbNotices = new System.Windows.Forms.RichTextBox();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.groupBox5 = new System.Windows.Forms.GroupBox();
            this.label5 = new System.Windows.Forms.Label();
            this.btSelectedAuthFile = new System.Windows.Forms.Button();
            this.txtAuthFilePath = new System.Windows.Forms.TextBox();
            this.btImportAuthFile = new System.Windows.Forms.Button();
            this.btExportLocalHardCode = new System.Windows.Forms.Button();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.btExportLocalHardCode1 = new System.Windows.Forms.Button();
            this.btSelectedFile1 = new System.Windows.Forms.Button();
            this.txtActivatedFilePath1 = new System.Windows.Forms.TextBox();
            this.btImportActivatedFile1 = new System.Windows.Forms.Button();
            this.btExportHardCode1 = new System.Windows.Forms.Button();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.btSelectedFile = new System.Windows.Forms.Button();
            this.txtActivatedFilePath = new System.Windows.Forms.TextBox();
            this.btImportActivatedFile = new System.Windows.Forms.Button();
            this.btExportHardCode = new System.Windows.Forms.Button();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.dlgSaveExportFile = new System.Windows.Forms.SaveFileDialog();
            this.dlgOpenImportFile = new System.Windows.Forms.OpenFileDialog();
            ((System.ComponentModel.ISupportInitialize)(this.statusBarPanel1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.sbpState)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.statusBarPanel2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.sbpServerState)).BeginInit();
            this.tabControl1.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.tabPage2.SuspendLayout();
            this.groupBox5.SuspendLayout();
            this.groupBox4.SuspendLayout();
            this.groupBox3.SuspendLayout();
            this.SuspendLayout();
            // 
            // statusBar1
            // 
            this.statusBar1.Location = new System.Drawing.Point(0, 342);
            this.statusBar1.Name = "statusBar1";
            this.statusBar1.Panels.AddRange(new System.Windows.Forms.StatusBarPanel[] {
            this.statusBarPanel1,
            this.sbpState,
            this.statusBarPanel2,
            this.sbpServerState});
            this.statusBar1.ShowPanels = true;
            this.statusBar1.Size = new System.Drawing.Size(614, 22);
            this.statusBar1.TabIndex = 6;
            this.statusBar1.Text = "statusBar1";
            // 
            // statusBarPanel1
            // 
            this.statusBarPanel1.Name = "statusBarPanel1";
            this.statusBarPanel1.Text = "监听服务状态：";
            this.statusBarPanel1.Width = 90;
            // 
            // sbpState
            // 
            this.sbpState.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring;
            this.sbpState.Name = "sbpState";
            this.sbpState.Width = 328;
            // 
            // statusBarPanel2
            // 
            this.statusBarPanel2.Name = "statusBarPanel2";
            this.statusBarPanel2.Text = "加密服务器状态：";
            // 
            // sbpServerState
            // 
            this.sbpServerState.Name = "sbpServerState";
            this.sbpServerState.Width = 80;
            // 
            // tabControl1
            // 
            this.tabControl1.Controls.Add(this.tabPage1);
            this.tabControl1.Controls.Add(this.tabPage2);
            this.tabControl1.Location = new System.Drawing.Point(12, 4);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(600, 332);
            this.tabControl1.TabIndex = 7;
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add(this.groupBox1);
            this.tabPage1.Controls.Add(this.groupBox2);
            this.tabPage1.Location = new System.Drawing.Point(4, 21);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage1.Size = new System.Drawing.Size(649, 307);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Text = "服务设置";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.txtMasterServer);
            this.groupBox1.Controls.Add(this.label4);
            this.groupBox1.Controls.Add(this.txtSlaverServer);
            this.groupBox1.Controls.Add(this.label3);
            this.groupBox1.Controls.Add(this.chkHotStandby);
            this.groupBox1.Controls.Add(this.label2);
            this.groupBox1.Controls.Add(this.btnTest);
            this.groupBox1.Controls.Add(this.btnStart);
            this.groupBox1.Controls.Add(this.btnStop);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Controls.Add(this.label11);
            this.groupBox1.Controls.Add(this.txtDogServer);
            this.groupBox1.Controls.Add(this.btnSave);
            this.groupBox1.Location = new System.Drawing.Point(17, 6);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(526, 137);
            this.groupBox1.TabIndex = 4;
            this.groupBox1.TabStop = false;
            // 
            // txtMasterServer
            // 
            this.txtMasterServer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtMasterServer.Location = new System.Drawing.Point(210, 81);
            this.txtMasterServer.Name = "txtMasterServer";
            this.txtMasterServer.Size = new System.Drawing.Size(105, 21);
            this.txtMasterServer.TabIndex = 5;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(141, 84);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(65, 12);
            this.label4.TabIndex = 13;
            this.label4.Text = "主服务器：";
            // 
            // txtSlaverServer
            // 
            this.txtSlaverServer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtSlaverServer.Location = new System.Drawing.Point(415, 82);
            this.txtSlaverServer.Name = "txtSlaverServer";
            this.txtSlaverServer.Size = new System.Drawing.Size(105, 21);
            this.txtSlaverServer.TabIndex = 6;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(332, 84);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(77, 12);
            this.label3.TabIndex = 11;
            this.label3.Text = "备份服务器：";
            this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // chkHotStandby
            // 
            this.chkHotStandby.AutoSize = true;
            this.chkHotStandby.Location = new System.Drawing.Point(111, 82);
            this.chkHotStandby.Name = "chkHotStandby";
            this.chkHotStandby.Size = new System.Drawing.Size(15, 14);
            this.chkHotStandby.TabIndex = 4;
            this.chkHotStandby.UseVisualStyleBackColor = true;
            this.chkHotStandby.CheckedChanged += new System.EventHandler(this.chkHotStandby_CheckedChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(16, 84);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(89, 12);
            this.label2.TabIndex = 9;
            this.label2.Text = "支持双机热备：";
            this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // btnTest
            // 
            this.btnTest.Location = new System.Drawing.Point(468, 108);
            this.btnTest.Name = "btnTest";
            this.btnTest.Size = new System.Drawing.Size(52, 23);
            this.btnTest.TabIndex = 8;
            this.btnTest.TabStop = false;
            this.btnTest.Text = "测试";
            this.btnTest.Visible = false;
            this.btnTest.Click += new System.EventHandler(this.btnTest_Click);
            // 
            // btnStart
            // 
            this.btnStart.Enabled = false;
            this.btnStart.Image = ((System.Drawing.Image)(resources.GetObject("btnStart.Image")));
            this.btnStart.Location = new System.Drawing.Point(111, 47);
            this.btnStart.Name = "btnStart";
            this.btnStart.Size = new System.Drawing.Size(26, 22);
            this.btnStart.TabIndex = 2;
            this.btnStart.Click += new System.EventHandler(this.btnStart_Click);
            // 
            // btnStop
            // 
            this.btnStop.Enabled = false;
            this.btnStop.Image = ((System.Drawing.Image)(resources.GetObject("btnStop.Image")));
            this.btnStop.Location = new System.Drawing.Point(143, 47);
            this.btnStop.Name = "btnStop";
            this.btnStop.Size = new System.Drawing.Size(26, 22);
            this.btnStop.TabIndex = 3;
            this.btnStop.Click += new System.EventHandler(this.btnStop_Click);
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(18, 17);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(87, 24);
            this.label1.TabIndex = 1;
            this.label1.Text = "加密服务器：";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label11
            // 
            this.label11.Location = new System.Drawing.Point(23, 49);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(82, 20);
            this.label11.TabIndex = 5;
            this.label11.Text = "监听服务：";
            this.label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // txtDogServer
            // 
            this.txtDogServer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtDogServer.Location = new System.Drawing.Point(111, 20);
            this.txtDogServer.Name = "txtDogServer";
            this.txtDogServer.Size = new System.Drawing.Size(251, 21);
            this.txtDogServer.TabIndex = 0;
            // 
            // btnSave
            // 
            this.btnSave.Location = new System.Drawing.Point(380, 18);
            this.btnSave.Name = "btnSave";
            this.btnSave.Size = new System.Drawing.Size(52, 23);
            this.btnSave.TabIndex = 1;
            this.btnSave.Text = "保存";
            this.btnSave.Click += new System.EventHandler(this.btnSave_Click);
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.rtbNotices);
            this.groupBox2.Location = new System.Drawing.Point(17, 149);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(526, 151);
            this.groupBox2.TabIndex = 5;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "信息";
            // 
            // rtbNotices
            // 
            this.rtbNotices.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.rtbNotices.DetectUrls = false;
            this.rtbNotices.Location = new System.Drawing.Point(6, 15);
            this.rtbNotices.Name = "rtbNotices";
            this.rtbNotices.ReadOnly = true;
            this.rtbNotices.Size = new System.Drawing.Size(501, 130);
            this.rtbNotices.TabIndex = 1;
            this.rtbNotices.TabStop = false;
            this.rtbNotices.Text = "";
            // 
            // tabPage2
            // 
            this.tabPage2.Controls.Add(this.groupBox5);
            this.tabPage2.Controls.Add(this.groupBox4);
            this.tabPage2.Controls.Add(this.groupBox3);
            this.tabPage2.Location = new System.Drawing.Point(4, 21);
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage2.Size = new System.Drawing.Size(592, 307);
            this.tabPage2.TabIndex = 1;
            this.tabPage2.Text = "高级";
            this.tabPage2.UseVisualStyleBackColor = true;
            // 
            // groupBox5
            // 
            this.groupBox5.Controls.Add(this.label5);
            this.groupBox5.Controls.Add(this.btSelectedAuthFile);
            this.groupBox5.Controls.Add(this.txtAuthFilePath);
            this.groupBox5.Controls.Add(this.btImportAuthFile);
            this.groupBox5.Controls.Add(this.btExportLocalHardCode);
            this.groupBox5.Location = new System.Drawing.Point(11, 6);
            this.groupBox5.Name = "groupBox5";
            this.groupBox5.Size = new System.Drawing.Size(571, 134);
            this.groupBox5.TabIndex = 10;
            this.groupBox5.TabStop = false;
            this.groupBox5.Text = "产品授权";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.ForeColor = System.Drawing.Color.Red;
            this.label5.Location = new System.Drawing.Point(13, 101);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(515, 12);
            this.label5.TabIndex = 9;
            this.label5.Text = "（说明：只能导入本机的授权文件，Vista以上的操作系统需要以系统管理员身份运行本程序！）";
            // 
            // btSelectedAuthFile
            // 
            this.btSelectedAuthFile.Location = new System.Drawing.Point(485, 58);
            this.btSelectedAuthFile.Name = "btSelectedAuthFile";
            this.btSelectedAuthFile.Size = new System.Drawing.Size(33, 23);
            this.btSelectedAuthFile.TabIndex = 8;
            this.btSelectedAuthFile.Text = "...";
            this.btSelectedAuthFile.UseVisualStyleBackColor = true;
            this.btSelectedAuthFile.Click += new System.EventHandler(this.btSelectedAuthFile_Click);
            // 
            // txtAuthFilePath
            // 
            this.txtAuthFilePath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtAuthFilePath.Location = new System.Drawing.Point(140, 58);
            this.txtAuthFilePath.Name = "txtAuthFilePath";
            this.txtAuthFilePath.Size = new System.Drawing.Size(339, 21);
            this.txtAuthFilePath.TabIndex = 7;
            // 
            // btImportAuthFile
            // 
            this.btImportAuthFile.Location = new System.Drawing.Point(15, 58);
            this.btImportAuthFile.Name = "btImportAuthFile";
            this.btImportAuthFile.Size = new System.Drawing.Size(119, 23);
            this.btImportAuthFile.TabIndex = 6;
            this.btImportAuthFile.Text = "导入软加密证书";
            this.btImportAuthFile.UseVisualStyleBackColor = true;
            this.btImportAuthFile.Click += new System.EventHandler(this.btImportAuthFile_Click);
            // 
            // btExportLocalHardCode
            // 
            this.btExportLocalHardCode.Location = new System.Drawing.Point(15, 20);
            this.btExportLocalHardCode.Name = "btExportLocalHardCode";
            this.btExportLocalHardCode.Size = new System.Drawing.Size(165, 23);
            this.btExportLocalHardCode.TabIndex = 4;
            this.btExportLocalHardCode.Text = "导出软加密证书配置信息...";
            this.btExportLocalHardCode.UseVisualStyleBackColor = true;
            this.btExportLocalHardCode.Click += new System.EventHandler(this.btExportLocalHardCode_Click);
            // 
            // groupBox4
            // 
            this.groupBox4.Controls.Add(this.btExportLocalHardCode1);
            this.groupBox4.Controls.Add(this.btSelectedFile1);
            this.groupBox4.Controls.Add(this.txtActivatedFilePath1);
            this.groupBox4.Controls.Add(this.btImportActivatedFile1);
            this.groupBox4.Controls.Add(this.btExportHardCode1);
            this.groupBox4.Location = new System.Drawing.Point(11, 282);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(526, 10);
            this.groupBox4.TabIndex = 5;
            this.groupBox4.TabStop = false;
            this.groupBox4.Text = "备份服务器";
            // 
            // btExportLocalHardCode1
            // 
            this.btExportLocalHardCode1.Location = new System.Drawing.Point(221, 21);
            this.btExportLocalHardCode1.Name = "btExportLocalHardCode1";
            this.btExportLocalHardCode1.Size = new System.Drawing.Size(165, 23);
            this.btExportLocalHardCode1.TabIndex = 4;
            this.btExportLocalHardCode1.Text = "导出软加密证书配置信息...";
            this.btExportLocalHardCode1.UseVisualStyleBackColor = true;
            this.btExportLocalHardCode1.Click += new System.EventHandler(this.btExportLocalHardCode1_Click);
            // 
            // btSelectedFile1
            // 
            this.btSelectedFile1.Location = new System.Drawing.Point(487, 60);
            this.btSelectedFile1.Name = "btSelectedFile1";
            this.btSelectedFile1.Size = new System.Drawing.Size(33, 23);
            this.btSelectedFile1.TabIndex = 3;
            this.btSelectedFile1.Text = "...";
            this.btSelectedFile1.UseVisualStyleBackColor = true;
            this.btSelectedFile1.Click += new System.EventHandler(this.btSelectedFile1_Click);
            // 
            // txtActivatedFilePath1
            // 
            this.txtActivatedFilePath1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtActivatedFilePath1.Location = new System.Drawing.Point(143, 60);
            this.txtActivatedFilePath1.Name = "txtActivatedFilePath1";
            this.txtActivatedFilePath1.Size = new System.Drawing.Size(340, 21);
            this.txtActivatedFilePath1.TabIndex = 2;
            // 
            // btImportActivatedFile1
            // 
            this.btImportActivatedFile1.Location = new System.Drawing.Point(18, 59);
            this.btImportActivatedFile1.Name = "btImportActivatedFile1";
            this.btImportActivatedFile1.Size = new System.Drawing.Size(119, 23);
            this.btImportActivatedFile1.TabIndex = 1;
            this.btImportActivatedFile1.Text = "导入年注册文件";
            this.btImportActivatedFile1.UseVisualStyleBackColor = true;
            this.btImportActivatedFile1.Click += new System.EventHandler(this.btImportActivatedFile1_Click);
            // 
            // btExportHardCode1
            // 
            this.btExportHardCode1.Location = new System.Drawing.Point(18, 20);
            this.btExportHardCode1.Name = "btExportHardCode1";
            this.btExportHardCode1.Size = new System.Drawing.Size(140, 23);
            this.btExportHardCode1.TabIndex = 0;
            this.btExportHardCode1.Text = "导出年注册配置信息...";
            this.btExportHardCode1.UseVisualStyleBackColor = true;
            this.btExportHardCode1.Click += new System.EventHandler(this.btExportHardCode1_Click);
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.btSelectedFile);
            this.groupBox3.Controls.Add(this.txtActivatedFilePath);
            this.groupBox3.Controls.Add(this.btImportActivatedFile);
            this.groupBox3.Controls.Add(this.btExportHardCode);
            this.groupBox3.Location = new System.Drawing.Point(11, 157);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(571, 119);
            this.groupBox3.TabIndex = 4;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "产品激活";
            // 
            // btSelectedFile
            // 
            this.btSelectedFile.Location = new System.Drawing.Point(490, 68);
            this.btSelectedFile.Name = "btSelectedFile";
            this.btSelectedFile.Size = new System.Drawing.Size(33, 21);
            this.btSelectedFile.TabIndex = 3;
            this.btSelectedFile.Text = "...";
            this.btSelectedFile.UseVisualStyleBackColor = true;
            this.btSelectedFile.Click += new System.EventHandler(this.btSelectedFile_Click);
            // 
            // txtActivatedFilePath
            // 
            this.txtActivatedFilePath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtActivatedFilePath.Location = new System.Drawing.Point(146, 68);
            this.txtActivatedFilePath.Name = "txtActivatedFilePath";
            this.txtActivatedFilePath.Size = new System.Drawing.Size(327, 21);
            this.txtActivatedFilePath.TabIndex = 2;
            // 
            // btImportActivatedFile
            // 
            this.btImportActivatedFile.Location = new System.Drawing.Point(15, 68);
            this.btImportActivatedFile.Name = "btImportActivatedFile";
            this.btImportActivatedFile.Size = new System.Drawing.Size(125, 23);
            this.btImportActivatedFile.TabIndex = 1;
            this.btImportActivatedFile.Text = "导入年注册文件";
            this.btImportActivatedFile.UseVisualStyleBackColor = true;
            this.btImportActivatedFile.Click += new System.EventHandler(this.btImportActivatedFile_Click);
            // 
            // btExportHardCode
            // 
            this.btExportHardCode.Location = new System.Drawing.Point(13, 20);
            this.btExportHardCode.Name = "btExportHardCode";
            this.btExportHardCode.Size = new System.Drawing.Size(140, 23);
            this.btExportHardCode.TabIndex = 0;
            this.btExportHardCode.Text = "导出年注册配置信息...";
            this.btExportHardCode.UseVisualStyleBackColor = true;
            this.btExportHardCode.Click += new System.EventHandler(this.btExportHardCode_Click);
            // 
            // toolTip1
            // 
            this.toolTip1.ShowAlways = true;
            // 
            // dlgSaveExportFile
            // 
            this.dlgSaveExportFile.DefaultExt = "txt";
            this.dlgSaveExportFile.Filter = "txt file (*.txt)|*.txt|all file (*.*)|*.*";
            // 
            // dlgOpenImportFile
            // 
            this.dlgOpenImportFile.Filter = "uf file (*.uf)|*.uf|u8 file (*.u8)|*.u8|(*.txt)|*.txt|all file (*.*)|*.*";
            // 
            // DogSet
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 14);
            this.ClientSize = new System.Drawing.Size(614, 364);
            this.Controls.Add(this.tabControl1);
            this.Controls.Add(this.statusBar1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "DogSet";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "加密监听服务设置";
            this.Load += new System.EventHandler(this.DogSet_Load);
            ((System.ComponentModel.ISupportInitialize)(this.statusBarPanel1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.sbpState)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.statusBarPanel2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.sbpServerState)).EndInit();
            this.tabControl1.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.tabPage2.ResumeLayout(false);
            this.groupBox5.ResumeLayout(false);
            this.groupBox5.PerformLayout();
            this.groupBox4.ResumeLayout(false);
            this.groupBox4.PerformLayout();
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            this.ResumeLayout(false);

		}
		#endregion

        /// <summary>
        /// Fills the form from the stored settings and then refreshes every status display; the
        /// order matters because later steps read the text boxes and the checkbox set here.
        /// </summary>
        private void DogSet_Load(object sender, System.EventArgs e)
        {
            // Index 0 is the encryption server, 1 the master, 2 the backup, and 3 the hot-standby
            // flag as text.
            string[] values = Set.GetDogServerInfos();
            txtDogServer.Text = values[0];
            this.txtMasterServer.Text = values[1];
            this.txtSlaverServer.Text = values[2];
            // bool.Parse accepts only "True" or "False" in any case and throws on anything else,
            // so the stored flag must be in that form.
            this.chkHotStandby.Checked = bool.Parse(values[3]);
            // Called directly because assigning Checked raises CheckedChanged only when the value
            // changes. When hot standby is off, this clears the master and backup names just
            // loaded.
            this.SetHotStandbyState();
            this.InitTooltips();
            InitState();
            InitNotices();
            // Passing false makes the ping only report reachability, without resetting the license
            // server.
            InitServerState(false);
        }

        /// <summary>
        /// Validates the typed names, saves them through Set.SetDogServer, then pings the
        /// encryption server again and resets the license server if the ping succeeds.
        /// </summary>
        private void btnSave_Click(object sender, System.EventArgs e)
		{
            bool hotStandbyEnable = this.GetHotStandbySupportedFlag();
            string dogServerName = this.txtDogServer.Text.Trim();
            string masterServerName = this.txtMasterServer.Text.Trim();
            string slaverServerName = this.txtSlaverServer.Text.Trim();

            if (dogServerName.StartsWith("http://", StringComparison.OrdinalIgnoreCase))
            {
                MessageBox.Show("请输入正确的服务器名称！");
                txtDogServer.Focus();
            }
            else
            {
                // In hot standby both names are required and must differ ignoring case, so "SRV1"
                // and "srv1" count as the same server.
                if (hotStandbyEnable)
                {
                    //双机热备，需要验证主服务器和备份服务器。
                    if (string.IsNullOrEmpty(masterServerName))
                    {
                        MessageBox.Show("主服务器不能为空！");
                        this.txtMasterServer.Focus();
                        return;
                    }

                    if (string.IsNullOrEmpty(slaverServerName))
                    {
                        MessageBox.Show("备份服务器不能为空！");
                        this.txtSlaverServer.Focus();
                        return;
                    }

                    if (string.Equals(masterServerName, slaverServerName, StringComparison.OrdinalIgnoreCase))
                    {
                        MessageBox.Show("主服务器和备份服务器不能相同！");
                        this.txtSlaverServer.Focus();
                        return;
                    }
                }

                // The save button is disabled only while Set.SetDogServer runs, which keeps it
                // from being clicked again during the call.
                btnSave.Enabled = false;
                // When hot standby is off, the master and backup boxes were cleared by
                // SetHotStandbyState, so empty names are stored.
                Set.SetDogServer(dogServerName, masterServerName, slaverServerName, hotStandbyEnable);
                MessageBox.Show("保存完毕！");
                btnSave.Enabled = true;
                //重置加密服务器
                this.InitServerState(true);
            }
		}

        /// <summary>
        /// Disables both buttons, asks Set to start the service, then shows the started layout and
        /// reloads the notices.
        /// </summary>
        private void btnStart_Click(object sender, System.EventArgs e)
		{
            btnStart.Enabled = false;
            btnStop.Enabled = false;
            sbpState.Text = "服务正在启动......";
            Set.Service_Start();
            // Lets pending window messages, including the repaint of the status text, run after
            // the blocking start call returns.
            Application.DoEvents();
            btnStart.Enabled = false;
            btnStop.Enabled = true;
            sbpState.Text = "服务已启动";
            // The notices reload only if Set.GetServiceState now returns 1; otherwise the box is
            // cleared.
            InitNotices();
		}

        /// <summary>
        /// Mirror of btnStart_Click: stops the service, then enables only the start button.
        /// </summary>
        private void btnStop_Click(object sender, System.EventArgs e)
		{
            btnStart.Enabled = false;
            btnStop.Enabled = false;
            sbpState.Text = "服务正在停止......";
            Set.Service_Stop();
            Application.DoEvents();
            btnStart.Enabled = true;
            btnStop.Enabled = false;
            sbpState.Text = "服务已停止";
            // With the service stopped, CheckDogService returns false here, so this call clears
            // the notices box.
            InitNotices();
        }

        #region 初始化界面

        /// <summary>
        /// Maps the numeric service state from Set.GetServiceState onto the status text and the
        /// start and stop buttons.
        /// </summary>
        private void InitState()
        {
            int state = Set.GetServiceState();
            // Start is enabled for every listed state except -1 and 1; stop is enabled only for 1.
            // A value outside -1 to 5 leaves the text and buttons as they were.
            switch (state)
            {
                case -1:
                    this.sbpState.Text = "服务没有安装或安装错误";
                    btnStart.Enabled = false;
                    btnStop.Enabled = false;
                    break;
                case 0:
                    this.sbpState.Text = "服务已停止";
                    btnStart.Enabled = true;
                    btnStop.Enabled = false;
                    break;
                case 1:
                    this.sbpState.Text = "服务已启动";
                    btnStart.Enabled = false;
                    btnStop.Enabled = true;
                    break;
                case 2:
                    this.sbpState.Text = "服务暂停";
                    btnStart.Enabled = true;
                    btnStop.Enabled = false;
                    break;
                case 3:
                    this.sbpState.Text = "服务正在停止";
                    btnStart.Enabled = true;
                    btnStop.Enabled = false;
                    break;
                case 4:
                    this.sbpState.Text = "服务正在启动";
                    btnStart.Enabled = true;
                    btnStop.Enabled = false;
                    break;
                case 5:
                    this.sbpState.Text = "服务正在暂停";
                    btnStart.Enabled = true;
                    btnStop.Enabled = false;
                    break;
            }
        }

        private void InitTooltips()
        {
            toolTip1.SetToolTip(this.txtDogServer, "格式：IP地址或机器名");
            toolTip1.SetToolTip(this.txtMasterServer, "格式：IP地址或机器名");
            toolTip1.SetToolTip(this.txtSlaverServer, "格式：IP地址或机器名");
            toolTip1.SetToolTip(this.btnStart, "启动");
            toolTip1.SetToolTip(this.btnStop, "停止");
        }

        /// <summary>
        /// Shows license details only while the service is running; otherwise the box is emptied.
        /// </summary>
        private void InitNotices()
        {
            if (!CheckDogService())
            {
                rtbNotices.Text = string.Empty;
            }
            else
            {
                string notices = string.Empty;
                
                try
                {
                    // Any exception from License.GetLicenseInfo is shown in the notices box in
                    // place of the details.
                    notices = License.GetLicenseInfo();
                }
                catch (System.Exception ex)
                {
                    rtbNotices.Text = ex.Message;
                    // Returning here skips SetSoftLicenseVisible, so the licence controls keep
                    // their current enabled state after a failure.
                    return;
                }
                    
                rtbNotices.Text = notices;

                this.SetSoftLicenseVisible();    // C4571-0303011
            }
        }

        /// <summary>
        /// Only state 1 counts as running; the paused and transitional states 2 to 5 are treated
        /// like stopped.
        /// </summary>
        private bool CheckDogService()
        {
            int state = Set.GetServiceState();

            return state == 1;
        }

        /// <summary>
        /// Starts a non-blocking reachability test of the encryption server; the result arrives in
        /// TestServerCompletedCallback.
        /// </summary>
        private void InitServerState(bool resetLicenseServer)
        {
            bool hotStandbyEnable = GetHotStandbySupportedFlag();
            string dogServerName = this.txtDogServer.Text.Trim();

            //为空为本机
            if (string.IsNullOrEmpty(dogServerName))
            {
                // An empty server name means the local machine, so the loopback address is pinged.
                dogServerName = "127.0.0.1";
            }

            this.sbpServerState.Text = string.Empty;

            // The array order is a contract with GetServerStateAndResetLicenseServer, which reads
            // element 0 as the name and element 1 as the reset flag.
            object[] args = new object[]{dogServerName, resetLicenseServer};

            Util.TestHostNetworkConnectionAsync(dogServerName, this.TestServerCompletedCallback, args);

        }

        /// <summary>
        /// Runs when Util.TestHostNetworkConnectionAsync completes and writes the returned text
        /// into the server status panel.
        /// </summary>
        private void TestServerCompletedCallback(object sender, PingCompletedEventArgs args)
        {
            this.sbpServerState.Text = this.GetServerStateAndResetLicenseServer(args);
        }

        /// <summary>
        /// Returns "正常" only for a non-null reply with status Success and "未Ping通" for every other
        /// outcome; it resets the license server only after a successful ping.
        /// </summary>
        private string GetServerStateAndResetLicenseServer(PingCompletedEventArgs args)
        {
            string state = "未Ping通";

            if (args.Reply != null && args.Reply.Status == IPStatus.Success)
            {
                state = "正常";

                // UserState carries the array built in InitServerState; the casts assume exactly
                // that layout of string then bool.
                if (args.UserState != null)
                {
                    object[] objs = (object[])args.UserState;

                    string dogServerName = (string)objs[0];
                    bool resetLicenseServer = (bool)objs[1];

                    if (resetLicenseServer)
                    {
                        License.ResetLicenseServer(dogServerName);
                    }
                }
            }

            return state;
        }

        /// <summary>
        /// Presets the open dialog from a typed path. For an existing file C:\certs\a.uf it sets
        /// folder C:\certs, name a.uf and filter index 1. For an existing folder it sets only the
        /// folder. For a missing path it tries the parent found by cutting at the last backslash.
        /// </summary>
        private void InitImportFileDialog(string filePath)
        {
            if (!string.IsNullOrEmpty(filePath))
            {
                string directory = string.Empty;
                string fileName = string.Empty;
                string extension = string.Empty;

                FileInfo fileInfo = new FileInfo(filePath);

                if (fileInfo.Exists)
                {
                    directory = fileInfo.DirectoryName;
                    fileName = fileInfo.Name;
                    extension = fileInfo.Extension;
                }
                else
                {
                    DirectoryInfo dirInfo = new DirectoryInfo(filePath);

                    if (dirInfo.Exists)
                    {
                        directory = dirInfo.FullName;
                    }
                    else
                    {
                        // index > 0 ignores a path whose only backslash is its first character, so
                        // that case sets no folder.
                        int index = filePath.LastIndexOf('\\');

                        if(index > 0)
                        {
                            string tmpDir = filePath.Substring(0, index);

                            dirInfo = new DirectoryInfo(tmpDir);

                            if (dirInfo.Exists)
                            {
                                directory = dirInfo.FullName;
                            }
                        }
                    }
                }

                if (!string.IsNullOrEmpty(directory))
                {
                    this.dlgOpenImportFile.InitialDirectory = directory;
                }
                if (!string.IsNullOrEmpty(fileName))
                {
                    this.dlgOpenImportFile.FileName = fileName;
                }

                // FileDialog filter indexes start at 1; .uf selects the first entry and .u8 the
                // second.
                if (string.Equals(extension, ".uf", StringComparison.OrdinalIgnoreCase))
                {
                    this.dlgOpenImportFile.FilterIndex = 1;
                }
                else if (string.Equals(extension, ".u8", StringComparison.OrdinalIgnoreCase))
                {
                    this.dlgOpenImportFile.FilterIndex = 2;
                }
                else
                {
                    // Any other existing file selects entry 3, the *.txt entry in the four-entry
                    // filter used by SelectActivationFile; with no file name the index is left
                    // alone.
                    if (!string.IsNullOrEmpty(fileName))
                    {
                        this.dlgOpenImportFile.FilterIndex = 3;
                    }
                }
            }
        }
   
        #endregion

        #region 导出年注册、软加密证书

        /// <summary>
        /// 导出硬件特征码和防串特征码（压缩包）
        /// </summary>
        /// <param name="isMaster">true、主服务器 false、备份服务器</param>
        /// <param name="mode">0、年注册证书 1、软加密证书</param>
        private void ExportHardcode(bool isMaster, int mode)
        {
            // Collects the hardware code and the anti-transfer code for the chosen server, writes
            // each to its own text file in a fresh temp folder, and zips that folder to the path
            // the user picks.
            string fileName = string.Empty;
            string filepath = string.Empty;
            string[] paths = new string[2];
            // Default file name offered in the save dialog, not a path on disk.
            filepath = "SoftCertParamData.zip";

            //取硬件特征码
            if (!this.CheckDogService())
            {
                System.Windows.Forms.MessageBox.Show("请启动加密狗监听服务！");
                return;
            }

            string innerErr = string.Empty;
            // mode 0 asks for the annual registration code and mode 1 for the soft licence code;
            // either an error message or an empty code stops the export.
            string code = License.GetServerHardCode(isMaster, mode, out innerErr);

            if (!string.IsNullOrEmpty(innerErr))
            {
                MessageBox.Show(string.Format("获取硬件特征码失败！{0}",innerErr));
                return;
            }

            if (string.IsNullOrEmpty(code))
            {
                System.Windows.Forms.MessageBox.Show("获取硬件特征码失败！请检查服务器是否安装了加密狗或者授权证书。");
                return;
            }

            //取防串特征码
            string simbolicInfo = License.GetServerNoExchangecode(isMaster, out innerErr);

            if (!string.IsNullOrEmpty(innerErr))
            {
                MessageBox.Show(string.Format("获取防串特征码失败！{0}", innerErr));
                return;
            }

            // A new GUID-named folder guarantees that the zip contains only the two files written
            // below.
            string tempDirectory = System.IO.Path.GetTempPath() + Guid.NewGuid();
            Directory.CreateDirectory(tempDirectory);

            //生成文件一 SoftCertParamData
            fileName = tempDirectory + "\\SoftCertParamData.txt";
              
            // Opened in append mode, but the folder was just created, so each file holds only the
            // code written now.
            StreamWriter sw = new StreamWriter(fileName, true, System.Text.Encoding.ASCII);
            sw.Write(code);
            sw.Flush();
            sw.Dispose();
            paths[0] = fileName;
            
            //生成文件二 AntiTransCharacter
            fileName = tempDirectory + "\\AntiTransCharacter.txt";
            StreamWriter sw1 = new StreamWriter(fileName, true, System.Text.Encoding.ASCII);
            sw1.Write(simbolicInfo);
            sw1.Flush();
            sw1.Dispose();
            paths[1] = fileName;


            // The save dialog switches to a zip filter; cancelling leaves the temp folder in place
            // without creating a zip.
            this.dlgSaveExportFile.Filter = "压缩包 | *.zip";
            this.dlgSaveExportFile.FileName = filepath;

            DialogResult result = this.dlgSaveExportFile.ShowDialog();

            string Err2 = string.Empty;

            if (result == DialogResult.OK)
            {
                // The whole temp folder is compressed, so the archive holds SoftCertParamData.txt
                // and AntiTransCharacter.txt.
                CompressToZip(tempDirectory, this.dlgSaveExportFile.FileName, out Err2);
                if (Err2 != "")
                {
                    MessageBox.Show(string.Format("压缩文件错误！{0}", Err2));
                }
                MessageBox.Show("导出成功！");
            }
        }

        /// <summary>
        /// 生成年注册文件（原有方法）
        /// </summary>
        /// <param name="isMaster">true、主服务器 false、备份服务器</param>
        /// <param name="mode">0、年注册证书 1、软加密证书</param>
        private void ExportHardcodeYear(bool isMaster, int mode)
        {
            // Same service and code checks as ExportHardcode, but the hardware code alone is
            // written as one ASCII text file with no zip.
            if (!this.CheckDogService())
            {
                System.Windows.Forms.MessageBox.Show("请启动加密狗监听服务！");
                return;
            }

            string innerErr;
            string code = License.GetServerHardCode(isMaster, mode, out innerErr);

            if (!string.IsNullOrEmpty(innerErr))
            {
                MessageBox.Show(Util.GetMessage("获取配置信息失败！请检查服务器是否安装了加密服务。", innerErr));
                return;
            }

            if (string.IsNullOrEmpty(code))
            {
                System.Windows.Forms.MessageBox.Show("获取配置信息失败！请检查服务器是否安装了加密狗或者授权证书。");
                return;
            }

            // Uses whatever Filter and FileName dlgSaveExportFile currently hold, since this
            // method sets neither.
            DialogResult result = this.dlgSaveExportFile.ShowDialog();

            if (result == DialogResult.OK)
            {
                // OpenFile returns a stream for the chosen path; the using block disposes the
                // writer and, through it, that stream.
                using (StreamWriter sw = new StreamWriter(this.dlgSaveExportFile.OpenFile(), System.Text.Encoding.ASCII))
                {
                    sw.Write(code);
                    sw.Flush();
                }

                MessageBox.Show("导出成功！");
            }
        }
        #endregion

        /// <summary>
        /// 选择激活文件
        /// </summary>
        private void SelectActivationFile(TextBox shower)
        {
            // Opens the picker at the location already typed in the box and copies the chosen path
            // back into that box on OK.
            string filePath = shower.Text.Trim();
            this.InitImportFileDialog(filePath);

            // The filter is set after InitImportFileDialog picks an index, and it keeps the same
            // four-entry order that index assumes.
            this.dlgOpenImportFile.Filter = "uf file (*.uf)|*.uf|u8 file (*.u8)|*.u8|uf file (*.txt)|*.txt|all file (*.*)|*.*";

            DialogResult result = this.dlgOpenImportFile.ShowDialog();

            if (result == DialogResult.OK)
            {
                shower.Text = this.dlgOpenImportFile.FileName;
            }
        }
        /// <summary>
        /// 选择证书文件
        /// </summary>
        private void SelectActivationFile2(TextBox shower)
        {
            // Same flow as SelectActivationFile, but with a two-entry zip filter for the licence
            // archive.
            string filePath = shower.Text.Trim();
            this.InitImportFileDialog(filePath);

            this.dlgOpenImportFile.Filter = "zip file (*.zip)|*.zip|all file (*.*)|*.*";

            DialogResult result = this.dlgOpenImportFile.ShowDialog();

            if (result == DialogResult.OK)
            {
                shower.Text = this.dlgOpenImportFile.FileName;
            }
        }

        /// <summary>
        /// 导入激活文件
        /// </summary>
        /// <param name="file"></param>
        private void ImportActivationFile(string file, bool isMaster)
        {
            // Checks run in order: service running, path given, file exists, content not empty;
            // each failure shows a message and stops.
            if (!this.CheckDogService())
            {
                System.Windows.Forms.MessageBox.Show("请启动加密狗监听服务！");
                return;
            }
            if (string.IsNullOrEmpty(file))
            {
                MessageBox.Show("请指定激活文件!");
                return;
            }

            FileInfo fileInfo = new FileInfo(file);

            if (!fileInfo.Exists)
            {
                MessageBox.Show("指定的激活文件不存在!");
                return;
            }

            string fileValue = string.Empty;

            // OpenText reads the file as UTF-8 text; the whole content is passed on as one string.
            using (StreamReader reader = fileInfo.OpenText())
            {
                fileValue = reader.ReadToEnd();
            }

            if (string.IsNullOrEmpty(fileValue))
            {
                MessageBox.Show("无效的激活文件!");
                return;
            }

            string innerErr;
            // isMaster chooses which server receives the data; innerErr is shown with the generic
            // message when the call reports failure.
            bool success = License.SetServerActivatedInfo(isMaster, fileValue, out innerErr);

            if (!success)
            {
                MessageBox.Show(Util.GetMessage("导入激活文件失败!", innerErr));
                return;
            }

            MessageBox.Show("导入成功");
        }


        /// <summary>
        /// 导出激活信息
        /// </summary>
        private void btExportHardCode_Click(object sender, EventArgs e)
        {
            // The master annual export writes a plain text file through ExportHardcodeYear.
            this.ExportHardcodeYear(true, 0);
        }

        /// <summary>
        /// 选择要导入的文件
        /// </summary>
        private void btSelectedFile_Click(object sender, EventArgs e)
        {
            this.SelectActivationFile(this.txtActivatedFilePath);
        }

        /// <summary>
        /// 导入激活文件
        /// </summary>
        private void btImportActivatedFile_Click(object sender, EventArgs e)
        {
            this.ImportActivationFile(this.txtActivatedFilePath.Text.Trim(), true);
        }

        /// <summary>
        /// 导出激活信息（备份服务器）
        /// </summary>
        private void btExportHardCode1_Click(object sender, EventArgs e)
        {
            // The backup annual export goes through ExportHardcode, so it produces a zip with both
            // codes, unlike the master button.
            this.ExportHardcode(false, 0);
        }

        /// <summary>
        /// Imports into the backup server using the path typed in the backup box.
        /// </summary>
        private void btImportActivatedFile1_Click(object sender, EventArgs e)
        {
            this.ImportActivationFile(this.txtActivatedFilePath1.Text.Trim(), false);
        }

        private void btSelectedFile1_Click(object sender, EventArgs e)
        {
            this.SelectActivationFile(this.txtActivatedFilePath1);
        }

        /// <summary>
        /// Unpacks the chosen zip into a fresh temp folder, checks for AntiAct.yy, licence.u8 and
        /// licence.uf, and copies those found into the Windows system folder. Unlike the other
        /// import path, it does not require the service to be running.
        /// </summary>
        private void btImportAuthFile_Click(object sender, EventArgs e)
        {
            string fileValue = string.Empty;

            string filePath = txtAuthFilePath.Text.Trim();
            if (string.IsNullOrEmpty(filePath))
            {
                MessageBox.Show("请指定授权文件!");
                return;
            }

            FileInfo fileInfo = new FileInfo(filePath);

            if (!fileInfo.Exists)
            {
                MessageBox.Show("指定的授权文件不存在!");
                return;
            }


            string tempDirectory = System.IO.Path.GetTempPath() + Guid.NewGuid();
            Directory.CreateDirectory(tempDirectory);
            string dengjiErr = string.Empty;
            // An unzip error is shown, but processing goes on, and the later file checks decide
            // the outcome.
            CompressToUnZip(filePath, tempDirectory, out dengjiErr);
            if (dengjiErr != "")
            {
                MessageBox.Show(string.Format("解压文件错误！{0}", dengjiErr));
            }

            string shebeiValue = string.Empty;
            string licenceValue = string.Empty;
            string licencefValue = string.Empty;
            // 校验Data1
            string AntiTransCharacter = tempDirectory + "\\AntiAct.yy";
            // Counts how many of the three expected files were found; zero found is treated as an
            // invalid archive.
            int flag = 0;//文件计数
            FileInfo fileInfo1 = new FileInfo(AntiTransCharacter);
            if (fileInfo1.Exists)
            {
                using (StreamReader reader = fileInfo1.OpenText())
                {
                    fileValue = reader.ReadToEnd();
                }

                if (string.IsNullOrEmpty(fileValue))
                {
                    MessageBox.Show("授权文件AntiAct.yy错误!");
                    return;
                }
                string Err = string.Empty;
                // The anti-transfer content is also sent to the master server through License
                // before the file copy.
                License.SetServerNoExchangeInfo(true, fileValue, out Err);
                //拷贝到系统文件夹中重命名yy文件
                shebeiValue = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "AntiAct.yy");
                flag++;
            }
            // 校验Data2
            string Licence_u8 = tempDirectory + "\\licence.u8";
            FileInfo fileInfo2 = new FileInfo(Licence_u8);
            string datau8=string.Empty ;
            if (fileInfo2.Exists)
            {
                using (StreamReader reader = fileInfo2.OpenText())
                {
                    datau8 = reader.ReadToEnd();
                }

                if (string.IsNullOrEmpty(datau8))
                {
                    MessageBox.Show("授权文件licence.u8错误!");
                    return;
                }
                // A target path is set only for files that exist, so missing files keep an empty
                // target and are skipped by CopyFileToSystem.
                licenceValue = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "licence.u8");
                flag++;
            }
            // 校验Data3
            string Licence_uf = tempDirectory + "\\licence.uf";
            FileInfo fileInfo3 = new FileInfo(Licence_uf);
            if (fileInfo3.Exists)
            {
                using (StreamReader reader = fileInfo3.OpenText())
                {
                    fileValue = reader.ReadToEnd();
                }

                if (string.IsNullOrEmpty(fileValue))
                {
                    MessageBox.Show("授权文件licence.uf错误!");
                    return;
                }
                licencefValue = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "licence.uf");
                flag++;
            }

            // Any found file with empty content has already returned above, so by this point every
            // found file has content.
            if (flag == 0)
            {
                MessageBox.Show("授权文件licence.uf错误!");
                return;
            }

            // Copies happen only after all three checks pass, so a bad file aborts the import
            // before anything is written to the system folder.
            CopyFileToSystem(shebeiValue, AntiTransCharacter);
            CopyFileToSystem(licenceValue, Licence_u8);
            CopyFileToSystem(licencefValue, Licence_uf);
            MessageBox.Show("导入成功！");
        }

        /// <summary>
        /// Replaces toFile with sourcefile by deleting any existing target first, because File.Copy
        /// without the overwrite flag throws if the target exists.
        /// </summary>
        private void CopyFileToSystem(string toFile,string sourcefile)
        {
            try
            {
                if (System.IO.File.Exists(toFile))
                {
                    System.IO.File.Delete(toFile);
                }

                // If the source is missing, nothing is copied, even when the delete above has
                // already run.
                if (System.IO.File.Exists(sourcefile))
                {
                    System.IO.File.Copy(sourcefile, toFile);
                }
            }
            catch (System.UnauthorizedAccessException ex1)
            {
                // Access and security failures get a hint to run as administrator; other errors
                // show only their message.
                MessageBox.Show(string.Format("导入失败！请使用系统管理员身份登录并运行本程序！\n{0}",ex1.Message));
            }
            catch (System.Security.SecurityException ex2)
            {
                MessageBox.Show(string.Format("导入失败！请使用系统管理员身份登录并运行本程序！\n{0}",ex2.Message));
            }
            catch (System.Exception ex)
            {
                MessageBox.Show(string.Format("导入失败！\n{0}",ex.Message));
            }
        }

        private void btSelectedAuthFile_Click(object sender, EventArgs e)
        {
            this.SelectActivationFile2(this.txtAuthFilePath);
        }

        private void btExportLocalHardCode_Click(object sender, EventArgs e)
        {
            // Soft licence export for the master server: mode 1 with isMaster true.
            this.ExportHardcode(true, 1);
        }

        private void btExportLocalHardCode1_Click(object sender, EventArgs e)
        {
            this.ExportHardcode(false, 1);
        }

        /// <summary>
        /// Diagnostic handler for a hidden button. It finds the first active IPv4 Ethernet adapter
        /// whose unicast addresses include a fixed address and shows that adapter's MAC address.
        /// </summary>
        private void btnTest_Click(object sender, EventArgs e)
        {
            string proIP = "192.168.154.1";

            IPAddress proIPAddr = null;

            if (!string.IsNullOrEmpty(proIP))
            {
                // If parsing fails, proIPAddr stays null and the first adapter that passes the
                // filters is chosen.
                IPAddress.TryParse(proIP, out proIPAddr);
            }

            NetworkInterface proNetWorkInterface = null;

            NetworkInterface[] all = NetworkInterface.GetAllNetworkInterfaces();

            if (all != null)
            {
                foreach (NetworkInterface ni in all)
                {
                    if (!ni.Supports(NetworkInterfaceComponent.IPv4))
                    {
                        continue;
                    }

                    if (ni.OperationalStatus != OperationalStatus.Up)
                    {
                        continue;
                    }

                    // Only the four Ethernet interface types pass; wireless, loopback and tunnel
                    // adapters are skipped.
                    if (ni.NetworkInterfaceType != NetworkInterfaceType.Ethernet
                        && ni.NetworkInterfaceType != NetworkInterfaceType.GigabitEthernet
                        && ni.NetworkInterfaceType != NetworkInterfaceType.FastEthernetFx
                        && ni.NetworkInterfaceType != NetworkInterfaceType.FastEthernetT
                        )
                    {
                        continue;
                    }

                    //获取前端IP的网卡
                    if (proIPAddr == null)
                    {
                        proNetWorkInterface = ni;
                        break;
                    }

                    IPInterfaceProperties property = ni.GetIPProperties();

                    foreach (IPAddressInformation addr in property.UnicastAddresses)
                    {
                        // object.Equals compares IPAddress values, not references, so an address
                        // parsed separately still matches.
                        if (object.Equals(proIPAddr, addr.Address))
                        {
                            proNetWorkInterface = ni;
                            break;
                        }
                    }

                    // The inner break leaves only the address loop; this check ends the adapter
                    // loop once a match is found.
                    if (proNetWorkInterface != null)
                    {
                        break;
                    }
                }

                if (proNetWorkInterface != null)
                {
                    PhysicalAddress Address = proNetWorkInterface.GetPhysicalAddress();
                    byte[] bytes = Address.GetAddressBytes();

                    string hardCode = string.Empty;

                    // Each byte becomes two uppercase hex digits joined by hyphens, so bytes 0x00
                    // 0x1A 0x2B show as "00-1A-2B".
                    for (int i = 0; i < bytes.Length; i++)
                    {
                        hardCode += bytes[i].ToString("X2");

                        if (i != bytes.Length - 1)
                        {
                            hardCode += "-";
                        }
                    }

                    MessageBox.Show(hardCode);
                }
            }
        }

        #region 双机热备设置

        private void chkHotStandby_CheckedChanged(object sender, EventArgs e)
        {
            this.SetHotStandbyState();
        }

        /// <summary>
        /// Applies the effective hot-standby flag: the master and backup fields are enabled and the
        /// backup group is shown only when it is true, and the names are cleared when it is false.
        /// </summary>
        private void SetHotStandbyState()
        {
            bool hotStandbyEnable = GetHotStandbySupportedFlag();

            this.label4.Enabled = hotStandbyEnable;
            this.txtMasterServer.Enabled = hotStandbyEnable;

            this.label3.Enabled = hotStandbyEnable;
            this.txtSlaverServer.Enabled = hotStandbyEnable;

            this.groupBox4.Visible = hotStandbyEnable;

            // The soft licence group is shown in both modes.
            this.groupBox5.Visible = true ;

            if (!hotStandbyEnable)
            {
                this.txtMasterServer.Text = string.Empty;
                this.txtSlaverServer.Text = string.Empty;

                // The activation group is captioned as product activation in single-server mode
                // and as the master server in hot standby.
                this.groupBox3.Text = "产品激活";
            }
            else
            {
                this.groupBox3.Text = "主服务器";
            }
        }

        /// <summary>
        /// Hot standby stays available only when SupportHotStandby is "1" or "true" in any case;
        /// any other value hides all of its controls for the life of the form.
        /// </summary>
        private void HideHotStandbySetting()
        {
            string settingValue = Util.GetAppSettingValue("SupportHotStandby");

            if (settingValue != "1"
                && !settingValue.Equals("true", StringComparison.OrdinalIgnoreCase))
            {
                this._hideHotStandby = true;
            }

            if (this._hideHotStandby)
            {
                this.label2.Visible = false;
                this.chkHotStandby.Visible = false;

                this.label3.Visible = false;
                this.txtSlaverServer.Visible = false;

                this.label4.Visible = false;
                this.txtMasterServer.Visible = false;

                this.groupBox4.Visible = false;

                this.groupBox3.Text = "产品激活";
            }

        }

        /// <summary>
        /// Every hot-standby decision goes through this method, so a hidden setting forces false
        /// even if the stored flag checked the box.
        /// </summary>
        private bool GetHotStandbySupportedFlag()
        {
            if (this._hideHotStandby)
                return false;

            return this.chkHotStandby.Checked;
        }

        #endregion C4571-0303011

        /// <summary>
        /// Enables the export and import controls of the soft licence group and shows its red note;
        /// it is called after licence info loads successfully.
        /// </summary>
        private void SetSoftLicenseVisible()
        {
            bool visible = License.CurrentAuthType == AuthTypeEnum.SoftLicense;
            visible = true;

            this.label5.Visible = true;
            this.btExportLocalHardCode.Enabled = visible;
            this.btExportLocalHardCode1.Enabled = visible;

            this.btImportAuthFile.Enabled = visible;
            this.txtAuthFilePath.Enabled = visible;
            this.btSelectedAuthFile.Enabled = visible;
        }

        /// <summary>
        /// Adds or removes the advanced tab; the Contains checks keep it from being added twice or
        /// removed when absent.
        /// </summary>
        private void SetAdvPageEnable(bool enable)
        {
            if (enable)
            {
                if (!this.tabControl1.TabPages.Contains(this.tabPage2))
                {
                    this.tabControl1.TabPages.Add(this.tabPage2);
                }
               
            }
            else
            {

                if (this.tabControl1.TabPages.Contains(this.tabPage2))
                {
                    this.tabControl1.TabPages.Remove(this.tabPage2);
                }
            }
        }

        /// <summary>
        /// Extracts zipFile into DestPath through CZip; callers treat any non-empty Error as
        /// failure.
        /// </summary>
        private void CompressToUnZip(string zipFile, string DestPath, out string Error)
        {
            CZip cz = new CZip();

            cz.UnZipFile(zipFile, DestPath, out Error);
        }
        /// <summary>
        /// 压缩文件并存放到指定位置
        /// </summary>
        /// <param name="SourcePath">要压缩的文件夹</param>
        private void CompressToZip(string SourcePath, string targetZip, out string Error)
        {
            // Compresses the folder SourcePath into targetZip through CZip; Error reports a
            // failure as text rather than as an exception.
            CZip cz = new CZip();

            cz.ZipFile(SourcePath, targetZip, out Error);
        }

   }
}
