/*
 * Drives a four-page installer wizard that applies a hotfix package, described by an XML
 * configuration, to either a back-office installation found in the registry or a store front
 * installation the user picks. At load the configuration is read into cfgDoc and shared fields.
 * CheckSystem then fixes the install path, the current version and the operating mode (bRunFront),
 * checks versions and installed patches, and stops processes and services. DoUpdate walks the
 * Update/Item nodes and hands each one, by type and action, to UpdateClient; updateStep is a
 * shared cursor that the progress callback can move back to retry an item. FinishUpdate writes
 * version records, restarts services and commits the shared SQL transactions only when every item
 * was reached; in auto mode AutoInstall calls these steps directly, otherwise each tab page change
 * triggers them.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.Net;
using System.Security.Cryptography;
using System.Windows.Forms;
using System.Xml;
using Microsoft.Win32;
using UFIDA.Retail.DataExchange;
using System.Globalization;
using System.IO;
using System.Threading;
using UFIDA.Retail.Compression;
using System.ServiceProcess;
using System.Data.SqlClient;

namespace UFIDA.Retail.HotFix
{
    /// <summary>
    /// FormMain 的摘要说明。
    /// </summary>
    public class FormMain : System.Windows.Forms.Form
    {
        #region 静态变量
        /// <summary>
        /// Executable names of the store front programs. KillProcess strips the extension before
        /// matching processes, and RunFrontProgram and WriteHotFixRecord build paths under
        /// installPath from them.
        /// </summary>
        private const string C_UserStoreName = "UFIDA.Retail.ControlPanel.exe";
        private const string C_UserDecktopName = "UFIDA.Retail.UserDesktop.exe";
        private const string C_UserTouchKeysName = "UFIDA.Retail.TouchKeys.exe";
        #endregion

        private System.Windows.Forms.Button btnBack;
        private System.Windows.Forms.Button btnNext;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.TabControl tabControl;
        private System.Windows.Forms.Panel palMain;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.TabPage tabWelcome;
        private System.Windows.Forms.TabPage tabCheck;
        private System.Windows.Forms.TabPage tabUpdate;
        private System.Windows.Forms.TabPage tabFinish;
        private System.Windows.Forms.PictureBox pictureBox2;
        private System.Windows.Forms.PictureBox pictureBox3;
        private System.Windows.Forms.PictureBox pictureBox4;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label lblTitle1;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label lblTitle2;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Label labInfo;
        private System.Windows.Forms.Label labVersion;
        private System.Windows.Forms.Label labHotFixs;
        private System.Windows.Forms.Label labInstallPath;
        private System.Windows.Forms.Label labInstallVer;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.Label labResultInfo;
        private System.Windows.Forms.Label labResult;
        private System.ComponentModel.IContainer components;
        private Label labHotTitle;
        private TextBox textItemList;
        private Label labDBLink;
        private ProgressBar progressBar;
        private Label labProgress;

        /// <summary>
        /// Value of the Info element's system attribute. It appears in the first note line and in
        /// the prompt asking to stop running services.
        /// </summary>
        private string updateSystem;
        /// <summary>
        /// Whether the database lives on this machine. It is set from the front configuration or by
        /// IsLocalDatabase, and it decides whether SQL items run locally and which component
        /// identity is used.
        /// </summary>
        private bool bIsLocal = true;
        private XmlDocument cfgDoc;
        /// <summary>
        /// Performs the file, SQL, component and process operations and reports progress back
        /// through client_OutPutMsg.
        /// </summary>
        private UpdateClient client;
        private string installPath;
        private string updateFilePath;
        /// <summary>
        /// Back-office folder that receives store front items; set by GetDBInfo and passed to
        /// InstallRetailFrontHotFixItem.
        /// </summary>
        private string frontRootPath;
        private string currentVersion;
        private string installVersion;
        private string upgradeVersion;
        private string hotFixVersion;
        private string innerVersion;
        private string fileVersion;
        private string bAutoUpdate;
        private string configPath = string.Empty;
        /// <summary>
        /// Latest source-file write times applied so far. In front mode they are raised item by
        /// item and written back to the front configuration and database. The init copies keep the
        /// values read at the check step, for display and as the baseline given to
        /// CopyDirectoryForFront.
        /// </summary>
        private DateTime fileDateTime = DateTime.MinValue;
        private DateTime dataBaseDateTime = DateTime.MinValue;
        private DateTime templateDateTime = DateTime.MinValue;
        private DateTime initfileDateTime = DateTime.MinValue;
        private DateTime initdataBaseDateTime = DateTime.MinValue;
        private DateTime inittemplateDateTime = DateTime.MinValue;
        /// <summary>
        /// Shared connection and transaction, passed by reference into UpdateClient so that
        /// successive SQL items run in one transaction. FinishUpdate commits it, and RollBack rolls
        /// it back to a named savepoint.
        /// </summary>
        private SqlConnection conn;
        private SqlTransaction tran;

        /// <summary>
        /// Second connection and transaction, used only for scripts returned by
        /// InstallRetailFrontHotFixItem; committed or rolled back alongside tran.
        /// </summary>
        private SqlConnection cdxsConn;
        private SqlTransaction cdxsTran;
        /// <summary>
        /// Flags read as text from the Info element. For restartIIS and killMMC an empty value
        /// behaves like "true", and front mode forces all of them to "false" at the check step.
        /// </summary>
        private string bRestartIIS;
        private string bKillMMC;
        /// <summary>
        /// Selects which entries of serviceList are stopped and started. 0 turns service handling
        /// off, 2 picks only the third entry, and any other value picks every index up to and
        /// including itself.
        /// </summary>
        private int iRestartSVCLevel;
        private string bRestartCOM;
        /// <summary>
        /// True once the user has picked a store front program at the check step. From then on
        /// DoUpdate runs RETAILFRONT items locally and skips the back-office branches.
        /// </summary>
        private bool bRunFront = false;
        private bool bIsOnline = false;
        private string companyName = "用友网络科技股份有限公司";
        /// <summary>
        /// Set from KillProcess results, so RunFrontProgram relaunches only a program that was
        /// running before the update.
        /// </summary>
        private bool bRestartUserDesktop;
        private bool bRestartStore;
        /// <summary>
        /// Registry root for the product key. LoadConfigXml replaces it with SOFTWARE in a 32-bit
        /// process and with SOFTWARE\Wow6432Node in a 64-bit one.
        /// </summary>
        private string softpath = "SOFTWARE\\Wow6432Node";
        //productname的可能值：用友连锁零售管理系统-零售管理端、用友U8+连锁零售管理系统-零售管理端
        private string productname = "用友U8+连锁零售管理系统-零售管理端";
        private string upgradeCompanyName;
        /// <summary>
        /// Company and product key path. LoadConfigXml prefixes it with softpath and may redirect
        /// it to the upgrade company, and WriteHotFixRecord rebuilds it after moving keys.
        /// </summary>
        private string C_RegPath = "用友网络科技股份有限公司\\用友U8+连锁零售管理系统-零售管理端";

        /// <summary>
        /// Number of Update items started so far, which is also the index of the next item.
        /// DoUpdate reads its loop index from it, client_OutPutMsg decrements it to repeat an item,
        /// and FinishUpdate compares it with maxStep before committing.
        /// </summary>
        private int updateStep;
        private int maxStep;
        /// <summary>
        /// Set only by AbortUpdate. DoUpdate stops at its next item, and the callers then skip
        /// FinishUpdate.
        /// </summary>
        private bool updateError;

        /// <summary>
        /// Service names whose position matters. iRestartSVCLevel 1 selects indexes 0 and 1, level
        /// 2 selects only index 2, and level 3 or more selects all three.
        /// </summary>
        private string[] serviceList = { "UFIDAConnectorSvc", "UFIDAConnectorManagerSvc", "U8DRP_DogMonitor" };

        /// <summary>
        /// Account used for installed components. It is filled with the fixed local account, taken
        /// from the login dialog, or left empty; blShowUserName limits the dialog to one showing
        /// inside the item loop.
        /// </summary>
        public string strUserName = string.Empty;
        public string strPassWord = string.Empty;
        private bool blShowUserName = false;
        private OpenFileDialog openFileDialog;
        private Label labDataBaseTime;

        public FormMain()
        {
            //
            // Windows 窗体设计器支持所必需的
            //
            if (Thread.CurrentThread.CurrentCulture.Name != Thread.CurrentThread.CurrentUICulture.Name)
            {
                // Aligns the UI culture with the regional culture so the HotFix resource strings
                // and the culture folder chosen in LoadConfigXml agree.
                Thread.CurrentThread.CurrentUICulture = new CultureInfo(Thread.CurrentThread.CurrentCulture.Name);
            }
            InitializeComponent();
            // Resource texts replace the designer texts, and for en-us the images are swapped;
            // CheckSystem repeats both after switching culture.
            ApplyUIText();
            ApplyUIImage();
        }

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormMain));
            this.btnBack = new System.Windows.Forms.Button();
            this.btnNext = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.palMain = new System.Windows.Forms.Panel();
            this.tabControl = new System.Windows.Forms.TabControl();
            this.tabWelcome = new System.Windows.Forms.TabPage();
            this.textItemList = new System.Windows.Forms.TextBox();
            this.labVersion = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.labInfo = new System.Windows.Forms.Label();
            this.tabCheck = new System.Windows.Forms.TabPage();
            this.labDataBaseTime = new System.Windows.Forms.Label();
            this.labDBLink = new System.Windows.Forms.Label();
            this.labHotTitle = new System.Windows.Forms.Label();
            this.labHotFixs = new System.Windows.Forms.Label();
            this.labInstallVer = new System.Windows.Forms.Label();
            this.labInstallPath = new System.Windows.Forms.Label();
            this.lblTitle1 = new System.Windows.Forms.Label();
            this.tabUpdate = new System.Windows.Forms.TabPage();
            this.labProgress = new System.Windows.Forms.Label();
            this.progressBar = new System.Windows.Forms.ProgressBar();
            this.lblTitle2 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.tabFinish = new System.Windows.Forms.TabPage();
            this.label8 = new System.Windows.Forms.Label();
            this.labResultInfo = new System.Windows.Forms.Label();
            this.labResult = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.openFileDialog = new System.Windows.Forms.OpenFileDialog();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            this.pictureBox3 = new System.Windows.Forms.PictureBox();
            this.pictureBox4 = new System.Windows.Forms.PictureBox();
            this.palMain.SuspendLayout();
            this.tabControl.SuspendLayout();
            this.tabWelcome.SuspendLayout();
            this.tabCheck.SuspendLayout();
            this.tabUpdate.SuspendLayout();
            this.tabFinish.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox3)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox4)).BeginInit();
            this.SuspendLayout();
            // 
            // btnBack
            // 
            this.btnBack.Location = new System.Drawing.Point(232, 320);
            this.btnBack.Name = "btnBack";
            this.btnBack.Size = new System.Drawing.Size(76, 24);
            this.btnBack.TabIndex = 9;
            this.btnBack.Text = "<上一步(&B)";
            this.btnBack.Click += new System.EventHandler(this.btnBack_Click);
            // 
            // btnNext
            // 
            this.btnNext.Location = new System.Drawing.Point(312, 320);
            this.btnNext.Name = "btnNext";
            this.btnNext.Size = new System.Drawing.Size(76, 24);
            this.btnNext.TabIndex = 8;
            this.btnNext.Text = "下一步(&N)>";
            this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(392, 320);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(76, 24);
            this.btnCancel.TabIndex = 7;
            this.btnCancel.Text = "取消";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // palMain
            // 
            this.palMain.BackColor = System.Drawing.SystemColors.Window;
            this.palMain.Controls.Add(this.tabControl);
            this.palMain.Location = new System.Drawing.Point(0, 0);
            this.palMain.Name = "palMain";
            this.palMain.Size = new System.Drawing.Size(496, 304);
            this.palMain.TabIndex = 10;
            // 
            // tabControl
            // 
            this.tabControl.Appearance = System.Windows.Forms.TabAppearance.Buttons;
            this.tabControl.Controls.Add(this.tabWelcome);
            this.tabControl.Controls.Add(this.tabCheck);
            this.tabControl.Controls.Add(this.tabUpdate);
            this.tabControl.Controls.Add(this.tabFinish);
            this.tabControl.Location = new System.Drawing.Point(-4, -24);
            this.tabControl.Name = "tabControl";
            this.tabControl.SelectedIndex = 0;
            this.tabControl.Size = new System.Drawing.Size(512, 328);
            this.tabControl.TabIndex = 0;
            this.tabControl.SelectedIndexChanged += new System.EventHandler(this.tabControl_SelectedIndexChanged);
            // 
            // tabWelcome
            // 
            this.tabWelcome.BackColor = System.Drawing.SystemColors.Window;
            this.tabWelcome.Controls.Add(this.textItemList);
            this.tabWelcome.Controls.Add(this.labVersion);
            this.tabWelcome.Controls.Add(this.label3);
            this.tabWelcome.Controls.Add(this.labInfo);
            this.tabWelcome.Controls.Add(this.pictureBox1);
            this.tabWelcome.Location = new System.Drawing.Point(4, 24);
            this.tabWelcome.Name = "tabWelcome";
            this.tabWelcome.Size = new System.Drawing.Size(504, 300);
            this.tabWelcome.TabIndex = 0;
            this.tabWelcome.Text = "tabWelcome";
            // 
            // textItemList
            // 
            this.textItemList.BackColor = System.Drawing.Color.White;
            this.textItemList.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textItemList.CausesValidation = false;
            this.textItemList.Location = new System.Drawing.Point(180, 67);
            this.textItemList.Multiline = true;
            this.textItemList.Name = "textItemList";
            this.textItemList.ReadOnly = true;
            this.textItemList.Size = new System.Drawing.Size(300, 205);
            this.textItemList.TabIndex = 6;
            this.textItemList.WordWrap = false;
            // 
            // labVersion
            // 
            this.labVersion.AutoSize = true;
            this.labVersion.BackColor = System.Drawing.SystemColors.Window;
            this.labVersion.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labVersion.ForeColor = System.Drawing.Color.Blue;
            this.labVersion.Location = new System.Drawing.Point(179, 52);
            this.labVersion.Name = "labVersion";
            this.labVersion.Size = new System.Drawing.Size(143, 12);
            this.labVersion.TabIndex = 5;
            this.labVersion.Text = "补丁编号：RM-1000TO1010";
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(174, 277);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(160, 23);
            this.label3.TabIndex = 4;
            this.label3.Text = "点击\"下一步\"开始。";
            // 
            // labInfo
            // 
            this.labInfo.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labInfo.Location = new System.Drawing.Point(176, 8);
            this.labInfo.Name = "labInfo";
            this.labInfo.Size = new System.Drawing.Size(300, 40);
            this.labInfo.TabIndex = 1;
            this.labInfo.Text = "欢迎使用[用友U8+连锁零售管理系统]补丁安装向导";
            // 
            // tabCheck
            // 
            this.tabCheck.BackColor = System.Drawing.SystemColors.Window;
            this.tabCheck.Controls.Add(this.labDataBaseTime);
            this.tabCheck.Controls.Add(this.labDBLink);
            this.tabCheck.Controls.Add(this.labHotTitle);
            this.tabCheck.Controls.Add(this.labHotFixs);
            this.tabCheck.Controls.Add(this.labInstallVer);
            this.tabCheck.Controls.Add(this.labInstallPath);
            this.tabCheck.Controls.Add(this.lblTitle1);
            this.tabCheck.Controls.Add(this.pictureBox2);
            this.tabCheck.Location = new System.Drawing.Point(4, 24);
            this.tabCheck.Name = "tabCheck";
            this.tabCheck.Size = new System.Drawing.Size(504, 300);
            this.tabCheck.TabIndex = 1;
            this.tabCheck.Text = "tabPage1";
            // 
            // labDataBaseTime
            // 
            this.labDataBaseTime.Location = new System.Drawing.Point(24, 183);
            this.labDataBaseTime.Name = "labDataBaseTime";
            this.labDataBaseTime.Size = new System.Drawing.Size(448, 16);
            this.labDataBaseTime.TabIndex = 9;
            this.labDataBaseTime.Text = "数据库更新时间：";
            this.labDataBaseTime.Visible = false;
            // 
            // labDBLink
            // 
            this.labDBLink.Location = new System.Drawing.Point(24, 264);
            this.labDBLink.Name = "labDBLink";
            this.labDBLink.Size = new System.Drawing.Size(448, 23);
            this.labDBLink.TabIndex = 7;
            // 
            // labHotTitle
            // 
            this.labHotTitle.Location = new System.Drawing.Point(24, 160);
            this.labHotTitle.Name = "labHotTitle";
            this.labHotTitle.Size = new System.Drawing.Size(448, 16);
            this.labHotTitle.TabIndex = 6;
            this.labHotTitle.Text = "累计安装补丁列表：";
            this.labHotTitle.Visible = false;
            // 
            // labHotFixs
            // 
            this.labHotFixs.ForeColor = System.Drawing.Color.Blue;
            this.labHotFixs.Location = new System.Drawing.Point(24, 176);
            this.labHotFixs.Name = "labHotFixs";
            this.labHotFixs.Size = new System.Drawing.Size(448, 72);
            this.labHotFixs.TabIndex = 5;
            // 
            // labInstallVer
            // 
            this.labInstallVer.Location = new System.Drawing.Point(24, 136);
            this.labInstallVer.Name = "labInstallVer";
            this.labInstallVer.Size = new System.Drawing.Size(448, 16);
            this.labInstallVer.TabIndex = 4;
            this.labInstallVer.Text = "当前产品版本：";
            // 
            // labInstallPath
            // 
            this.labInstallPath.Location = new System.Drawing.Point(24, 112);
            this.labInstallPath.Name = "labInstallPath";
            this.labInstallPath.Size = new System.Drawing.Size(448, 16);
            this.labInstallPath.TabIndex = 3;
            this.labInstallPath.Text = "产品安装路径：";
            // 
            // lblTitle1
            // 
            this.lblTitle1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblTitle1.Location = new System.Drawing.Point(16, 64);
            this.lblTitle1.Name = "lblTitle1";
            this.lblTitle1.Size = new System.Drawing.Size(456, 20);
            this.lblTitle1.TabIndex = 2;
            this.lblTitle1.Tag = "CAPTION";
            this.lblTitle1.Text = "检查已经安装的产品信息";
            // 
            // tabUpdate
            // 
            this.tabUpdate.BackColor = System.Drawing.SystemColors.Window;
            this.tabUpdate.Controls.Add(this.labProgress);
            this.tabUpdate.Controls.Add(this.progressBar);
            this.tabUpdate.Controls.Add(this.lblTitle2);
            this.tabUpdate.Controls.Add(this.label4);
            this.tabUpdate.Controls.Add(this.pictureBox3);
            this.tabUpdate.Location = new System.Drawing.Point(4, 24);
            this.tabUpdate.Name = "tabUpdate";
            this.tabUpdate.Size = new System.Drawing.Size(504, 300);
            this.tabUpdate.TabIndex = 2;
            this.tabUpdate.Text = "tabUpdate";
            // 
            // labProgress
            // 
            this.labProgress.Location = new System.Drawing.Point(16, 176);
            this.labProgress.Name = "labProgress";
            this.labProgress.Size = new System.Drawing.Size(448, 16);
            this.labProgress.TabIndex = 6;
            this.labProgress.Text = "准备开始升级...";
            // 
            // progressBar
            // 
            this.progressBar.Location = new System.Drawing.Point(16, 192);
            this.progressBar.Name = "progressBar";
            this.progressBar.Size = new System.Drawing.Size(456, 23);
            this.progressBar.TabIndex = 5;
            // 
            // lblTitle2
            // 
            this.lblTitle2.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblTitle2.Location = new System.Drawing.Point(8, 64);
            this.lblTitle2.Name = "lblTitle2";
            this.lblTitle2.Size = new System.Drawing.Size(480, 24);
            this.lblTitle2.TabIndex = 4;
            this.lblTitle2.Tag = "CAPTION";
            this.lblTitle2.Text = "升级产品";
            // 
            // label4
            // 
            this.label4.Location = new System.Drawing.Point(8, 88);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(480, 23);
            this.label4.TabIndex = 2;
            this.label4.Text = "正在升级产品，请稍候...";
            // 
            // tabFinish
            // 
            this.tabFinish.BackColor = System.Drawing.SystemColors.Window;
            this.tabFinish.Controls.Add(this.label8);
            this.tabFinish.Controls.Add(this.labResultInfo);
            this.tabFinish.Controls.Add(this.labResult);
            this.tabFinish.Controls.Add(this.pictureBox4);
            this.tabFinish.Location = new System.Drawing.Point(4, 24);
            this.tabFinish.Name = "tabFinish";
            this.tabFinish.Size = new System.Drawing.Size(504, 300);
            this.tabFinish.TabIndex = 3;
            this.tabFinish.Text = "tabFinish";
            // 
            // label8
            // 
            this.label8.Location = new System.Drawing.Point(176, 248);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(296, 23);
            this.label8.TabIndex = 5;
            this.label8.Text = "点击\"完成\"退出。";
            // 
            // labResultInfo
            // 
            this.labResultInfo.Location = new System.Drawing.Point(176, 40);
            this.labResultInfo.Name = "labResultInfo";
            this.labResultInfo.Size = new System.Drawing.Size(296, 208);
            this.labResultInfo.TabIndex = 2;
            this.labResultInfo.Text = "安装向导已经完成全部升级步骤。";
            // 
            // labResult
            // 
            this.labResult.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labResult.Location = new System.Drawing.Point(176, 8);
            this.labResult.Name = "labResult";
            this.labResult.Size = new System.Drawing.Size(296, 23);
            this.labResult.TabIndex = 1;
            this.labResult.Text = "升级完成！";
            // 
            // label6
            // 
            this.label6.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.label6.Location = new System.Drawing.Point(0, 300);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(496, 2);
            this.label6.TabIndex = 11;
            // 
            // openFileDialog
            // 
            this.openFileDialog.FileName = "UFIDA.Retail.ControlPanel.exe";
            this.openFileDialog.Filter = "零售门店执行程序|UFIDA.Retail.ControlPanel.exe";
            this.openFileDialog.RestoreDirectory = true;
            // 
            // pictureBox1
            // 
            this.pictureBox1.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox1.BackgroundImage")));
            this.pictureBox1.Dock = System.Windows.Forms.DockStyle.Left;
            this.pictureBox1.Location = new System.Drawing.Point(0, 0);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(168, 300);
            this.pictureBox1.TabIndex = 0;
            this.pictureBox1.TabStop = false;
            // 
            // pictureBox2
            // 
            this.pictureBox2.BackgroundImage = global::UFIDA.Retail.HotFix.Properties.Resources.Top_cn;
            this.pictureBox2.Dock = System.Windows.Forms.DockStyle.Top;
            this.pictureBox2.Location = new System.Drawing.Point(0, 0);
            this.pictureBox2.Name = "pictureBox2";
            this.pictureBox2.Size = new System.Drawing.Size(504, 56);
            this.pictureBox2.TabIndex = 0;
            this.pictureBox2.TabStop = false;
            // 
            // pictureBox3
            // 
            this.pictureBox3.Dock = System.Windows.Forms.DockStyle.Top;
            this.pictureBox3.Image = global::UFIDA.Retail.HotFix.Properties.Resources.Top_cn;
            this.pictureBox3.Location = new System.Drawing.Point(0, 0);
            this.pictureBox3.Name = "pictureBox3";
            this.pictureBox3.Size = new System.Drawing.Size(504, 56);
            this.pictureBox3.TabIndex = 0;
            this.pictureBox3.TabStop = false;
            // 
            // pictureBox4
            // 
            this.pictureBox4.BackgroundImage = global::UFIDA.Retail.HotFix.Properties.Resources.Left_en;
            this.pictureBox4.Dock = System.Windows.Forms.DockStyle.Left;
            this.pictureBox4.Location = new System.Drawing.Point(0, 0);
            this.pictureBox4.Name = "pictureBox4";
            this.pictureBox4.Size = new System.Drawing.Size(168, 300);
            this.pictureBox4.TabIndex = 0;
            this.pictureBox4.TabStop = false;
            // 
            // FormMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(490, 355);
            this.ControlBox = false;
            this.Controls.Add(this.label6);
            this.Controls.Add(this.palMain);
            this.Controls.Add(this.btnBack);
            this.Controls.Add(this.btnNext);
            this.Controls.Add(this.btnCancel);
            this.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormMain";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "用友U8+连锁零售管理系统 - 补丁安装向导";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.FormMain_Load);
            this.palMain.ResumeLayout(false);
            this.tabControl.ResumeLayout(false);
            this.tabWelcome.ResumeLayout(false);
            this.tabWelcome.PerformLayout();
            this.tabCheck.ResumeLayout(false);
            this.tabUpdate.ResumeLayout(false);
            this.tabFinish.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox3)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox4)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion

        /// <summary>
        /// 应用程序的主入口点。
        /// </summary>
        [STAThread]
        private static void Main(string[] args)
        {
            // Command-line arguments are not used; the configuration decides between wizard and
            // automatic mode.
            FormMain frm = new FormMain();
            Application.Run(frm);
        }

        /// <summary>
        /// Loads the configuration and creates the update client before any page is used. A failure
        /// reports the message and requests exit, but Application.Exit only asks the message loop
        /// to close, so the statements after the catch still run.
        /// </summary>
        private void FormMain_Load(object sender, System.EventArgs e)
        {
            ///exe文件对话框过滤字符串需要注意
            try
            {
                // A dialog filter needs the description and the pattern separated by a vertical
                // bar; this one lets only the control-panel executable be picked.
                openFileDialog.Filter = string.Format("{0}|{1}", HotFix.RES_STR_TITLE_SELECTPATH, "UFIDA.Retail.ControlPanel.exe");
                this.BringToFront();
                cfgDoc = LoadConfigXml();
                client = new UpdateClient();
                // Every progress message from the client arrives in client_OutPutMsg, which lets a
                // failed operation be retried or aborted from within DoUpdate.
                client.OutPutMsg += new UpdateClient.LogEventHandler(client_OutPutMsg);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, HotFix.RES_STR_TITLE_UPDATE, MessageBoxButtons.OK, MessageBoxIcon.Error);
                Application.Exit();
            }
            btnBack.Enabled = false;
            // Only the exact lowercase text "true" in the autoupdate attribute starts unattended
            // installation; any other value leaves the wizard waiting for Next.
            if (bAutoUpdate == "true")
            {
                AutoInstall();
                return;
            }
            btnNext.Select();
            this.Cursor = Cursors.Default;
        }

        /// <summary>
        /// Runs check, update and finish without user input. tabControl_SelectedIndexChanged
        /// returns at once in auto mode, so the page changes here are only visual and each step is
        /// called directly. One-second pauses let each page be seen.
        /// </summary>
        private void AutoInstall()
        {
            Cursor currentCur = this.Cursor;
            this.Cursor = Cursors.WaitCursor;
            btnNext.Enabled = false;
            btnBack.Enabled = false;
            btnCancel.Enabled = false;
            // Load runs before the form is first shown, so the form is shown and painted
            // explicitly before the long synchronous work starts.
            this.Show();
            this.Refresh();
            Thread.Sleep(1000);
            try
            {
                tabControl.SelectedIndex = 1;
                this.Refresh();
                ///检测系统
                CheckSystem();
            }
            catch (Exception ex)
            {
                // A failed check leaves the form on the finish page with Cancel as the only
                // enabled button.
                ShowErrorMessage(ex.Message);
                btnCancel.Enabled = true;
                return;
            }

            Thread.Sleep(1000);
            try
            {
                tabControl.SelectedIndex = 2;
                this.Refresh();
                try
                {
                    // FinishUpdate is skipped when an abort happened during the item loop, so
                    // nothing is committed or recorded in that case.
                    DoUpdate();
                    if (updateError == false)
                        FinishUpdate();
                }
                catch (Exception ex)
                {
                    //如果失败回滚
                    ShowErrorMessage(ex.Message);
                    btnCancel.Enabled = true;
                    // An exception from the update restores IIS and services through AbortUpdate.
                    // Execution then continues to the finish page and exit.
                    AbortUpdate();
                }
            }
            catch (Exception ex)
            {
                ShowErrorMessage(ex.Message);
                btnCancel.Enabled = true;
                return;
            }

            Thread.Sleep(1000);
            SetButtonEnable(false, true, false);
            ///转到结束界面
            tabControl.SelectedIndex = 3;
            RemoveBakFile();
            btnNext.Text = HotFix.RES_STR_INFO_0001;
            btnNext.Enabled = false;
            this.Cursor = currentCur;
            this.Refresh();
            Thread.Sleep(1000);
            // Relaunches whichever front program KillProcess closed at the check step.
            if (bRunFront)
            {
                RunFrontProgram();
            }
            Application.DoEvents();
            Application.Exit();
        }

        /// <summary>
        /// Waits a second, then behaves like a click on Next, advancing to the following page.
        /// </summary>
        private void GotoNextTable()
        {
            Thread.Sleep(1000);
            this.btnNext_Click(this.btnNext, new System.EventArgs());
        }

        /// <summary>
        /// In wizard mode the page change runs each step. Page 1 checks the system, page 2 performs
        /// the update synchronously on the UI thread, and page 3 finishes; Back is enabled only
        /// after a successful check.
        /// </summary>
        private void tabControl_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            if (bAutoUpdate == "true")
                return;
            switch (tabControl.SelectedIndex)
            {
                case 0:
                    SetButtonEnable(false, true, true);
                    break;
                case 1:
                    {
                        // Buttons stay disabled while CheckSystem runs so the page cannot be left
                        // mid-check. On failure ShowErrorMessage moves to the finish page instead.
                        SetButtonEnable(false, false, true);

                        try
                        {
                            this.Cursor = Cursors.WaitCursor;

                            ///检测系统
                            CheckSystem();

                            SetButtonEnable(true, true, true);
                        }
                        catch (Exception ex)
                        {
                            ShowErrorMessage(ex.Message);
                        }
                    }
                    break;
                case 2:
                    {
                        // DoUpdate disables all buttons itself. Cancel is enabled again only on an
                        // exception, and FinishUpdate enables Next once every item was reached.
                        SetButtonEnable(false, false, true);

                        try
                        {
                            this.Refresh();
                            DoUpdate();
                            if (updateError == false)
                                FinishUpdate();
                        }
                        catch (Exception ex)
                        {
                            ShowErrorMessage(ex.Message);
                            btnCancel.Enabled = true;
                        }
                    }
                    break;
                case 3:
                    SetButtonEnable(false, true, false);
                    ///删除备份文件
                    RemoveBakFile();
                    // Next is relabelled with the finish text, which btnNext_Click uses to tell a
                    // finish click from an ordinary page advance.
                    btnNext.Text = HotFix.RES_STR_INFO_0001;
                    break;
            }
            if (bAutoUpdate == "true" && btnNext.Enabled)
            {
                tabControl.SelectedIndex++;
                tabControl_SelectedIndexChanged(tabControl, e);
            }
        }

        /// <summary>
        /// Turns any step's error into a warning box and a failure result on the finish page. In
        /// wizard mode, selecting page 3 also runs that page's handling, which removes the Bak
        /// folder.
        /// </summary>
        private void ShowErrorMessage(string errInfo)
        {
            Cursor = Cursors.Default;
            MessageBox.Show(errInfo, HotFix.RES_STR_TITLE_ERROR, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            labResult.Text = HotFix.RES_STR_INFO_0002;
            labResultInfo.Text = errInfo;
            labResultInfo.ForeColor = Color.Red;
            tabControl.SelectedIndex = 3;
        }

        private void btnNext_Click(object sender, System.EventArgs e)
        {
            // The button label is the only finish marker, so this test depends on the same
            // resource text that the finish page assigns.
            if (btnNext.Text == HotFix.RES_STR_INFO_0001)
            {
                if (bRunFront)
                {
                    RunFrontProgram();
                }
                Application.Exit();
                return;
            }
            // Advancing the page raises SelectedIndexChanged, which runs the next step.
            tabControl.SelectedIndex++;
        }

        private void btnBack_Click(object sender, System.EventArgs e)
        {
            tabControl.SelectedIndex--;
        }

        /// <summary>
        /// Cancel exits directly on the welcome and finish pages and asks first on the check page.
        /// On the update page it aborts instead of exiting, so IIS and services are started again.
        /// </summary>
        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            switch (tabControl.SelectedIndex)
            {
                case 0:
                    Application.Exit();
                    break;
                case 1:
                    if (DialogResult.Yes == MessageBox.Show(this, HotFix.RES_STR_ASK_CANCELSETUP, HotFix.RES_STR_TITLE_CONFIRM, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                    {
                        Application.Exit();
                    }
                    break;
                case 2:
                    if (DialogResult.Yes == MessageBox.Show(this, HotFix.RES_STR_ASK_CANCELSETUP, HotFix.RES_STR_TITLE_CONFIRM, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                    {
                        AbortUpdate();
                    }
                    break;
                case 3:
                    Application.Exit();
                    break;
            }
        }

        #region 升级过程
        /// <summary>
        /// 验证版本
        /// </summary>
        private void ValidateVersion()
        {
            //检查安装版本是否一致
            if (!string.IsNullOrEmpty(installVersion))
            {
                // Both checks compare GetNumVersion results. For example, an installVersion of
                // 10.1 and a currentVersion of 10.1.0 both become 101 and pass; an upgradeVersion
                // of 11.0 gives 110 and must be greater than 101.
                if (GetNumVersion(installVersion) != GetNumVersion(currentVersion))
                {
                    throw new Exception(string.Format(HotFix.RES_STR_INFO_0003, currentVersion, installVersion));
                }
            }
            //检查升级版本是否更高
            if (!string.IsNullOrEmpty(upgradeVersion))
            {
                if (GetNumVersion(upgradeVersion) == GetNumVersion(currentVersion))
                {
                    throw new Exception(string.Format(HotFix.RES_STR_INFO_0004, currentVersion, upgradeVersion));
                }
                if (GetNumVersion(upgradeVersion) < GetNumVersion(currentVersion))
                {
                    throw new Exception(string.Format(HotFix.RES_STR_INFO_0005, currentVersion, upgradeVersion));
                }
            }
        }

        /// <summary>
        /// Opens the product key writable. When that key is missing or holds no version subkeys,
        /// the key under the alternative product name directly below SOFTWARE is tried, and null
        /// comes back when neither exists.
        /// </summary>
        private RegistryKey GetRMKey()
        {
            RegistryKey reg = Registry.LocalMachine.OpenSubKey(C_RegPath, true);
            if (reg == null || reg.SubKeyCount == 0)
            {
                reg = Registry.LocalMachine.OpenSubKey("SOFTWARE\\用友网络科技股份有限公司\\用友连锁零售管理系统-零售管理端", true);
            }
            return reg;
        }


        /// <summary>
        /// Same lookup as GetRMKey, but also sets registryCreateNew when the alternative key is
        /// found with version subkeys.
        /// </summary>
        private RegistryKey GetRMKey(ref bool registryCreateNew)
        {
            RegistryKey reg = Registry.LocalMachine.OpenSubKey(C_RegPath, true);
            if (reg == null || reg.SubKeyCount == 0)
            {
                reg = Registry.LocalMachine.OpenSubKey("SOFTWARE\\用友网络科技股份有限公司\\用友连锁零售管理系统-零售管理端", true);
                if (reg != null && reg.SubKeyCount > 0)
                {
                    registryCreateNew = true;
                }
            }
            return reg;
        }

        /// <summary>
        /// Decides the operating mode and prepares for it. A registry key with exactly one version
        /// subkey selects back-office mode; a missing key lets the user pick a store front program
        /// whose configuration supplies path, version, dates and database. Back-office mode
        /// connects to the databases, refuses installed or older patches, and stops services and
        /// consoles. Front mode validates versions only for an offline local database and closes
        /// the front programs.
        /// </summary>
        private void CheckSystem()
        {
            this.Cursor = Cursors.WaitCursor;
            RegistryKey reg = GetRMKey();
            if (reg != null && reg.SubKeyCount > 0)
            {
                // The single subkey name is the current version, so more than one installed
                // version is refused.
                if (reg.SubKeyCount > 1)
                {
                    throw new Exception(HotFix.RES_STR_INFO_0006);
                }
                currentVersion = reg.GetSubKeyNames()[0];
            }
            else
            {
                //报出零售门店执行程序缺失错误消息,提示用户进行更新和数据库配置文件所在exe进行寻找
                //询问用户是否批量升级零售门店执行程序
                if (DialogResult.Yes == MessageBox.Show(this, HotFix.RES_STR_ASK_RUNINSTORE, HotFix.RES_STR_TITLE_CONFIRM, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                {
                    //打开文件浏览选择对话框，选择零售终端程序
                    openFileDialog.InitialDirectory = string.Format("{0}\\UFIDA\\Retail\\RetailFront\\Bin", Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles));
                    if (openFileDialog.ShowDialog(this) == DialogResult.OK)
                    {
                        string exeFileName = openFileDialog.FileName;
                        // Case-insensitive check that the chosen file is the control-panel
                        // executable; its configuration file sits beside it with .Config appended.
                        if (exeFileName.ToUpper().EndsWith(C_UserStoreName.ToUpper()))
                        {
                            string configFile = exeFileName + ".Config";
                            if (System.IO.File.Exists(configFile))
                            {
                                //存在零售门终端执行程序所在的目录，重取升级参数，改为零售终端升级方式
                                FrontConfigurationReader configreader = new FrontConfigurationReader(configFile);
                                bIsOnline = configreader.OnLine;
                                bIsLocal = configreader.GetIsLocalDatabase();
                                installPath = configreader.InstallPath;
                                updateFilePath = configreader.InstallPath + @"\StoreWS\RunHotFixPath\UpdateFile";
                                // Fills the three date fields by reference and returns the front
                                // database connection string.
                                string dataBaseConnectionString = configreader.GetLastDateTime(ref fileDateTime, ref dataBaseDateTime, ref templateDateTime);
                                currentVersion = configreader.MainVersion;

                                // Snapshots of the dates before any item runs. DoUpdate raises the
                                // working copies, while these stay fixed for display and
                                // comparison.
                                initfileDateTime = fileDateTime;
                                initdataBaseDateTime = dataBaseDateTime;
                                inittemplateDateTime = templateDateTime;
                                labHotTitle.Visible = true;
                                labHotTitle.Text = HotFix.RES_STR_INFO_0007 + initfileDateTime.ToString("yyyy-MM-dd HH:mm:ss");
                                // A connection is created here only for an offline front with a
                                // local database; otherwise conn stays null in front mode.
                                if (configreader.OnLine == false && configreader.IsLocal)
                                {
                                    conn = new SqlConnection(dataBaseConnectionString);
                                    labDataBaseTime.Visible = true;
                                    labDataBaseTime.Text = HotFix.RES_STR_INFO_0008 + initdataBaseDateTime.ToString("yyyy-MM-dd HH:mm:ss");
                                }
                                // The front configuration may name its own UI culture, in which
                                // case all texts and images are reapplied in that language.
                                if (!string.IsNullOrEmpty(configreader.UICultureName))
                                {
                                    Thread.CurrentThread.CurrentUICulture = new CultureInfo(configreader.UICultureName);
                                    ApplyUIText();
                                    ApplyUIImage();
                                }
                                bRunFront = true;
                            }
                        }
                    }
                }
                // Declining the question, cancelling the dialog, or choosing a file with no
                // configuration beside it all end here with an error.
                if (!bRunFront)
                {
                    throw new Exception(HotFix.RES_STR_INFO_0009);
                }
            }
            if (bRunFront)
            {
                // Front mode never restarts IIS, COM or services. Level 0 makes StopCSVC,
                // StartCSVC and IsRunning return at once.
                bRestartCOM = "false";
                bRestartIIS = "false";
                iRestartSVCLevel = 0;
                bKillMMC = "false";
                labInstallPath.Text = string.Format(HotFix.RES_STR_INFO_0010, installPath);
                labInstallVer.Text = string.Format(HotFix.RES_STR_INFO_0011, currentVersion);
                this.Refresh();
                if (!bIsOnline && bIsLocal)
                {
                    ValidateVersion();
                }
                KillProcess(C_UserTouchKeysName);
                // The return values record which programs were running, so only those are
                // restarted after the update.
                bRestartUserDesktop = KillProcess(C_UserDecktopName);
                bRestartStore = KillProcess(C_UserStoreName);
            }
            else
            {
                // reg now points at the version subkey; a missing InstallDir value yields a fixed
                // text instead of null.
                reg = reg.OpenSubKey(currentVersion);
                installPath = reg.GetValue("InstallDir", "未知").ToString();
                labInstallPath.Text = string.Format(HotFix.RES_STR_INFO_0010, installPath);
                labInstallVer.Text = string.Format(HotFix.RES_STR_INFO_0011, currentVersion);
                this.Refresh();
                ValidateVersion();

                // GetDBInfo opens both connections once to prove they work, and throws with a
                // resource prefix if either fails.
                if (conn == null || cdxsConn == null)
                {
                    GetDBInfo();
                }
                string lastFixVersion = string.Empty;
                string lastFixInnerVersion = string.Empty;
                //取已经安装的补丁
                string strSQL = @"SELECT fchrBugNo,ISNULL(fchrExportBugNo,fchrBugNo) AS fchrExportBugNo  FROM U8DRP_Template.dbo.BugNoList WITH(NOLOCK) ORDER BY fdtmDateTime DESC";
                // Rows come newest first, so the first export number starting with RM- is the most
                // recently installed RM patch.
                DataSet ds = new DataSet();
                using (SqlDataAdapter cmd = new SqlDataAdapter(strSQL, conn))
                {
                    cmd.Fill(ds);
                }
                if (ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
                {
                    string[] bugList = new string[ds.Tables[0].Rows.Count];
                    for (int i = 0; i < ds.Tables[0].Rows.Count; i++)
                    {
                        bugList[i] = ds.Tables[0].Rows[i]["fchrExportBugNo"].ToString();
                        if (lastFixVersion == string.Empty && bugList[i].ToUpper().StartsWith("RM-"))
                        {
                            lastFixVersion = bugList[i];
                            lastFixInnerVersion = ds.Tables[0].Rows[i]["fchrBugNo"].ToString();
                        }
                    }
                    // When that row's internal number is empty, the export number stands in for it
                    // in the ordering check below.
                    if (string.IsNullOrEmpty(lastFixInnerVersion))
                    {
                        lastFixInnerVersion = lastFixVersion;
                    }
                    labHotFixs.Text = string.Join(",", bugList);
                }
                // A substring search over the comma-joined list decides whether this patch is
                // already installed.
                labHotTitle.Visible = labHotFixs.Text.Length > 0;
                if (labHotFixs.Text.IndexOf(hotFixVersion) != -1)
                {
                    // Reinstalling is offered only for the latest RM patch or for a non-RM patch,
                    // and only after the user confirms. An older RM patch that is already
                    // installed is refused outright.
                    if (hotFixVersion == lastFixVersion || !hotFixVersion.ToUpper().StartsWith("RM-"))
                    {
                        if (DialogResult.No == MessageBox.Show(string.Format(HotFix.RES_STR_INFO_0012, hotFixVersion), HotFix.RES_STR_INFO_0013, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {
                            throw new Exception(string.Format(HotFix.RES_STR_INFO_0014, hotFixVersion));
                        }
                    }
                    else
                    {
                        throw new Exception(string.Format(HotFix.RES_STR_INFO_0014, hotFixVersion));
                    }
                }
                // Applies to single RM patches (no TO in the number) when an earlier RM patch
                // exists, and compares the last three characters as integers. For example, a last
                // inner number ending in 005 and an innerVersion ending in 003 give 3 < 5, so the
                // patch is refused. int.Parse throws if those characters are not digits.
                if (hotFixVersion.IndexOf("TO") == -1 && hotFixVersion.ToUpper().StartsWith("RM-") && lastFixVersion.Length > 3)
                {
                    int lastFixVersionNum = int.Parse(lastFixInnerVersion.Substring(lastFixInnerVersion.Length - 3, 3));
                    int currentFixVersionNum = int.Parse(innerVersion.Substring(innerVersion.Length - 3, 3));
                    if (currentFixVersionNum < lastFixVersionNum)
                    {
                        throw new Exception(string.Format(HotFix.RES_STR_INFO_0015, lastFixVersion));
                    }
                }
                // Services are stopped and management consoles closed before files and components
                // are replaced; an empty or "true" killMMC includes the consoles.
                StopCSVC();
                if (string.IsNullOrEmpty(bKillMMC) || bKillMMC.ToLower() == "true")
                {
                    KillProcess("mmc.exe");
                    KillProcess("UFIDA.Retail.DataExchange.ConsoleManager.exe");
                }
                Application.DoEvents();
                // Keeps stopping services until none of the selected ones runs. The user may retry
                // any number of times, and Cancel ends the check with an error.
                while (IsRunning())
                {
                    StopCSVC();
                    if (IsRunning())
                    {
                        if (MessageBox.Show(string.Format(HotFix.RES_STR_INFO_0016, updateSystem), "升级", MessageBoxButtons.RetryCancel, MessageBoxIcon.Warning) != DialogResult.Retry)
                        {
                            throw new Exception(HotFix.RES_STR_INFO_0017);
                        }
                        StopCSVC();
                    }
                }
            }
        }

        /// <summary>
        /// Reduces a version to a decimal. With three parts, the first part loses one leading zero
        /// and is joined to the second, so 10.1.0 gives 101 and 09.5.0 gives 95. Otherwise all dots
        /// are removed, so 10.1 gives 101. Non-numeric text makes Convert.ToDecimal throw.
        /// </summary>
        private decimal GetNumVersion(string version)
        {
            //把二级版本修改为一级版本
            string[] versionSplit = version.Split('.');
            if (versionSplit.Length == 3)
            {
                string head = versionSplit[0];
                if (head.StartsWith("0"))
                {
                    head = head.Substring(1, 1);
                }
                version = head + versionSplit[1];
            }
            else
            {
                version = version.Replace(".", "");
            }
            return Convert.ToDecimal(version);
        }

        /// <summary>
        /// 检查数据库服务器是否为本机
        /// </summary>
        /// <param name="databaseServer"></param>
        /// <returns></returns>
        private bool IsLocalDatabase(string databaseServer)
        {
            if (databaseServer.StartsWith("."))
            {
                return true;
            }
            if (databaseServer.ToLower().StartsWith("(local)"))
            {
                return true;
            }
            string thisHostIp = databaseServer;
            if (databaseServer.Contains(@"\"))
            {
                thisHostIp = thisHostIp.Substring(0, thisHostIp.IndexOf("\\"));
            }
            if (thisHostIp.ToLower() == Environment.MachineName.ToLower())
            {
                return true;
            }
            // Every address DNS returns for the machine name is compared as text with the host
            // part.
            IPAddress[] IPList = Dns.GetHostAddresses(Environment.MachineName);
            foreach (IPAddress ipAddress in IPList)
            {
                if (ipAddress.ToString() == thisHostIp)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Both connection strings come from the server configuration object. Each connection is
        /// opened and closed once only to verify it, and stays closed for later use by
        /// UpdateClient.
        /// </summary>
        private void GetDBInfo()
        {
            string strConn;
            UFIDA.Retail.DataExchange.ServerConfig objServerConfig = UFIDA.Retail.DataExchange.ServerConfig.GetConfigObject();
            try
            {
                // Target folder for store front files distributed from the back office.
                frontRootPath = objServerConfig.InstallDir + @"\DataExchangeWsNew\RetailFrontRoot\UpdateFile";
                bIsLocal = IsLocalDatabase(objServerConfig.DataServer);
                //获取GLD数据库Master连接串
                strConn = objServerConfig.GetBackConnectionString();
                conn = new SqlConnection(strConn);
                conn.Open();
                conn.Close();
                //获取GLD_CDXS数据库连接串
                strConn = objServerConfig.GetConnectionString();
                cdxsConn = new SqlConnection(strConn);
                cdxsConn.Open();
                cdxsConn.Close();
            }
            catch (Exception ex)
            {
                throw new Exception(HotFix.RES_STR_INFO_0018 + ex.Message);
            }
        }

        /// <summary>
        /// Applies the Update items in document order, starting at updateStep so a rewound run
        /// continues at the right item. An item is skipped when its version is below the current
        /// one or its osversion does not match. RETAILFRONT items run locally in front mode or are
        /// published for stores in back-office mode; other items run only in back-office mode.
        /// After the loop the component identity is settled, a step an abort's early return skips.
        /// </summary>
        private void DoUpdate()
        {
            string strModelConnect = string.Empty;
            string modelXmlPath = string.Empty;

            //是否存在GLD_CDXS数据库
            bool HasRightDB = RegistryHelper.BothDrpAndGLD();
            // HasRightDB chooses between the fixed local account and the login dialog for
            // component identity; origHasMaster makes related components stop only once.
            bool origHasMaster = false;
            bool existsOrigTable = false;

            #region 更新前禁止用户再操作数据，转到过程界面，进度条走起
            SetButtonEnable(false, false, false);
            this.Cursor = Cursors.WaitCursor;
            // In back-office mode IIS is stopped before files change, unless restartIIS is
            // explicitly false. The OrgTables check is made once for all norepeat items.
            if (!bRunFront)
            {
                //试图停止应用程序池和IIS，如果失败，提示升级失败
                string iisReset = System.IO.Path.Combine(Environment.SystemDirectory, "iisreset.exe");
                if (string.IsNullOrEmpty(bRestartIIS) || bRestartIIS.ToLower() == "true")
                {
                    client.RunExeFile(iisReset, "/STOP", false);
                }
                existsOrigTable = ExistsOrigTable();
            }
            #endregion

            string strXPath = "UpdateConfig/Update/Item";
            System.Xml.XmlNodeList nodeList = cfgDoc.SelectNodes(strXPath);
            maxStep = nodeList.Count;
            string exeScript = null;
            progressBar.Maximum = nodeList.Count;
            // The index is reread from updateStep after each pass instead of being incremented, so
            // a Retry in client_OutPutMsg repeats the same item. For example, item 3 fails,
            // updateStep goes from 4 back to 3, and i becomes 3 again.
            for (int i = updateStep; i < nodeList.Count; i = updateStep)
            {
                if (updateError)
                {
                    return;
                }
                updateStep++;
                XmlElement xmlUpd = (XmlElement)nodeList[i];
                string itemType = xmlUpd.GetAttribute("type").ToUpper();
                string action = xmlUpd.GetAttribute("action");
                // progress is one-based; with progressBar.Maximum equal to the item count, the
                // last item fills the bar.
                int progress = updateStep;
                string target = xmlUpd.GetAttribute("target");
                string dir = System.IO.Path.Combine(installPath, target);
                string workDir = xmlUpd.GetAttribute("workdir");
                string file = xmlUpd.GetAttribute("file");
                // Every item's source file lives in the UpdateFile folder beside the executable.
                string srcF = System.Windows.Forms.Application.StartupPath + "\\UpdateFile\\" + file;
                DateTime fileLastWriteTime = System.IO.File.GetLastWriteTime(srcF);
                #region 初试化
                // override means different things per action. For SQL items it decides the
                // transaction; for executables it is passed to RunExeFile and lowers TopMost while
                // the program runs.
                bool shouldBak = xmlUpd.GetAttribute("override") == "1";
                bool noRepeat = xmlUpd.GetAttribute("norepeat") == "1";
                string version = xmlUpd.GetAttribute("version");
                string osVersion = xmlUpd.GetAttribute("osversion");
                // Items aimed at older versions are skipped: a version of 100 against a current
                // 10.1.0 (101) is skipped, while 101 or higher runs.
                if (!string.IsNullOrEmpty(version))
                {
                    decimal numFileVersion = Convert.ToDecimal(version);
                    if (numFileVersion < GetNumVersion(currentVersion))
                    {
                        continue;
                    }
                }
                if (!string.IsNullOrEmpty(osVersion))
                {
                    // osversion must equal the text returned by Detect32bit, so an item can target
                    // one platform only.
                    if (osVersion != client.Detect32bit())
                    {
                        continue;
                    }
                }
                #endregion
                // RETAILFRONT items are executed in front mode and packaged for stores in
                // back-office mode.
                if ("RETAILFRONT" == itemType)
                {
                    if (bRunFront)
                    {
                        client.RunType = itemType;
                        switch (action)
                        {
                            case "0":
                                string destPath = System.IO.Path.Combine(installPath, target);
                                client.CopyFile(srcF, destPath, file, progress, true);
                                // Each applied file raises fileDateTime to the newest source write
                                // time seen; WriteHotFixRecord saves it into the front
                                // configuration.
                                if (System.IO.File.GetLastWriteTime(srcF) > fileDateTime)
                                {
                                    fileDateTime = System.IO.File.GetLastWriteTime(srcF);
                                }
                                continue;
                            case "1":
                                // SQL items are skipped with a message for an online front or a
                                // remote database. Otherwise they join the shared transaction and
                                // raise dataBaseDateTime.
                                if (bIsOnline)
                                {
                                    client_OutPutMsg(string.Format(HotFix.RES_STR_INFO_0019, file), progress, false);
                                    continue;
                                }
                                if (!bIsLocal)
                                {
                                    client_OutPutMsg(string.Format(HotFix.RES_STR_INFO_0020, file), progress, false);
                                    continue;
                                }
                                client.ExeSqlFile(ref conn, ref tran, srcF, progress);
                                if (System.IO.File.GetLastWriteTime(srcF) > dataBaseDateTime)
                                {
                                    dataBaseDateTime = System.IO.File.GetLastWriteTime(srcF);
                                }
                                continue;
                            case "3":
                                // initfileDateTime is passed as the baseline, while fileDateTime
                                // is raised by reference.
                                client.CopyDirectoryForFront(srcF, dir, progress, true, initfileDateTime, ref fileDateTime);
                                continue;
                            case "6":
                                {
                                    //零售门店只能运行门店升级路线下的补丁包，其他补丁包必须先传到门店升级路线，客户端只能运行门管家本身的exe
                                    workDir = System.IO.Path.Combine(installPath, "StoreWS\\RunHotFixPath\\UpdateFile");
                                    // Front packages always run from the store front's own hotfix
                                    // folder, so the executable is copied there first.
                                    client.CopyFile(srcF, workDir, file, progress, true);
                                    if (shouldBak)
                                    {
                                        // The wizard stops being topmost so the launched program's
                                        // window can be seen, and becomes topmost again
                                        // afterwards.
                                        TopMost = false;
                                    }
                                    client.RunExeFile(file, (string)null, workDir, shouldBak, progress);
                                    if (TopMost == false)
                                    {
                                        TopMost = true;
                                    }
                                    if (System.IO.File.GetLastWriteTime(srcF) > fileDateTime)
                                    {
                                        fileDateTime = System.IO.File.GetLastWriteTime(srcF);
                                    }
                                }
                                continue;
                            case "10"://升级模板数据文件增量日期
                                // Settings imports raise templateDateTime rather than
                                // fileDateTime.
                                client.ImportSettings(installPath, srcF, progress);
                                if (System.IO.File.GetLastWriteTime(srcF) > templateDateTime)
                                {
                                    templateDateTime = System.IO.File.GetLastWriteTime(srcF);
                                }
                                continue;
                            case "11":
                                client.DeCompressFile(srcF, dir, progress);
                                if (System.IO.File.GetLastWriteTime(srcF) > fileDateTime)
                                {
                                    fileDateTime = System.IO.File.GetLastWriteTime(srcF);
                                }
                                continue;
                        }
                    }
                    else
                    {
                        // A back-office SQL item runs on the model database and then on every
                        // online store database. Each database's DataBaseDateTime setting is
                        // stamped with the script's write time.
                        if (action == "1")
                        {
                            UFIDA.Retail.DataExchange.ServerConfig objServerConfig = UFIDA.Retail.DataExchange.ServerConfig.GetConfigObject();
                            string strSql = string.Format("UPDATE setting SET fchrValue='{0}' WHERE fchrCode='DataBaseDateTime'", System.IO.File.GetLastWriteTime(srcF).ToString("yyyy-MM-dd HH:mm:ss"));

                            string strConn = objServerConfig.GetBackConnectionString("model");
                            using (SqlConnection objConn = new SqlConnection(strConn))
                            {
                                objConn.Open();
                                client.ExeSqlFile(objConn, srcF, progress, "Model");
                                client.ExeSqlString(objConn, strSql);
                                objConn.Close();
                            }
                            exeScript = "SELECT a.fchrStoreName,b.fchrDataBaseName,b.fchrServerName FROM StoreDefine a with(nolock) INNER JOIN U8DRP_DataBase.dbo.Sys_StoreDataBase b  with(nolock) ON a.fchrStoreDefineID=b.fchrStoreDefineID WHERE a.fbitOnLine=1 ORDER BY fchrDataBaseName";
                            strConn = objServerConfig.GetBackConnectionString();
                            using (SqlConnection sqlConn = new SqlConnection(strConn))
                            {
                                sqlConn.Open();
                                using (SqlCommand objComm = new SqlCommand(exeScript, sqlConn))
                                {
                                    using (SqlDataReader objRead = objComm.ExecuteReader())
                                    {
                                        bool blCancel = true;

                                        // blCancel ends the store loop after an Abort; Ignore
                                        // skips only the current store.
                                        while ((objRead.Read()) && (blCancel != false))
                                        {
                                            strConn = objServerConfig.GetBackConnectionString(objRead["fchrServerName"].ToString(), objRead["fchrDataBaseName"].ToString());
                                            using (SqlConnection sqlConnStore = new SqlConnection(strConn))
                                            {
                                                bool blRetry = true;
                                                // Retry repeats the open and the script for the same
                                                // store until it succeeds or the user chooses Ignore
                                                // or Abort. Abort also calls AbortUpdate, so the
                                                // item loop stops at its next item.
                                                while (blRetry)
                                                {
                                                    try
                                                    {
                                                        sqlConnStore.Open();
                                                        client.ExeSqlFile(sqlConnStore, srcF, progress, objRead["fchrDataBaseName"].ToString());
                                                        client.ExeSqlString(sqlConnStore, strSql);
                                                        break;
                                                    }
                                                    catch
                                                    {
                                                        DialogResult dlgRst = MessageBox.Show(string.Format(HotFix.RES_STR_INFO_0021, objRead["fchrStoreName"], objRead["fchrDataBaseName"]), HotFix.RES_STR_INFO_0022, MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Warning);
                                                        switch (dlgRst)
                                                        {
                                                            case DialogResult.Cancel:
                                                            case DialogResult.Abort:
                                                                blCancel = false;
                                                                blRetry = false;
                                                                AbortUpdate();
                                                                break;
                                                            case DialogResult.Ignore:
                                                                blRetry = false;
                                                                break;
                                                        }
                                                    }
                                                }
                                                sqlConnStore.Close();
                                            }
                                        }
                                        objRead.Close();
                                    }
                                }
                                sqlConn.Close();
                            }
                        }

                        // The version published for the item is its version attribute, raised by
                        // 0.1 for an upgrade package, so 101 becomes 101.1. Without the attribute
                        // it is the numeric upgrade version, or the current version.
                        decimal numFileVersion = 0;
                        if (!string.IsNullOrEmpty(version))
                        {
                            numFileVersion = Convert.ToDecimal(version);
                            if (!string.IsNullOrEmpty(upgradeVersion))
                            {
                                numFileVersion += Convert.ToDecimal(0.1);
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(upgradeVersion))
                            {
                                numFileVersion = GetNumVersion(upgradeVersion);
                            }
                            else
                            {
                                numFileVersion = GetNumVersion(currentVersion);
                            }
                        }
                        // The client returns SQL that records the item, and that SQL runs in the
                        // second shared transaction.
                        exeScript = client.InstallRetailFrontHotFixItem(System.Windows.Forms.Application.StartupPath, frontRootPath, file, numFileVersion.ToString(), action, target, shouldBak, progress);
                        client.ExeSqlString(ref cdxsConn, ref cdxsTran, exeScript, progress);
                    }
                }
                else//原有补丁
                {
                    // Non-front items run only in back-office mode; in front mode they are passed
                    // over without a message.
                    if (!bRunFront)
                    {
                        switch (action)
                        {
                            case "0":
                                // A target containing $ is expanded by GetRealPath; any other
                                // target is relative to installPath.
                                if (target.Contains("$"))
                                {
                                    target = GetRealPath(target);
                                }
                                else
                                {
                                    target = System.IO.Path.Combine(installPath, target);
                                }
                                // copy已经修改补丁文件信息的xml文件
                                if (file.EndsWith("U8DRP_Model.xml", StringComparison.CurrentCultureIgnoreCase))
                                {
                                    // The model XML file carries a Server attribute set on this
                                    // machine. Its value is read before the copy and written back
                                    // afterwards, so the copy does not replace it.
                                    modelXmlPath = target + @"\" + file;
                                    if (System.IO.File.Exists(modelXmlPath))
                                    {
                                        strModelConnect = string.Empty;
                                        XmlDocument Doc = new XmlDocument();
                                        try
                                        {
                                            Doc.Load(modelXmlPath);
                                            if (Doc.DocumentElement.HasAttribute("Server"))
                                            {
                                                strModelConnect = Doc.DocumentElement.Attributes["Server"].Value;
                                            }
                                        }
                                        catch { }
                                        finally
                                        {
                                            Doc = null;
                                        }
                                    }
                                }
                                client.CopyFile(srcF, target, file, progress, true);

                                // 恢复已经修改补丁文件信息的xml文件		
                                if (!string.IsNullOrEmpty(strModelConnect))
                                {
                                    XmlDocument Doc = new XmlDocument();
                                    try
                                    {
                                        Doc.Load(modelXmlPath);
                                        Doc.DocumentElement.SetAttribute("Server", strModelConnect);
                                        Doc.Save(modelXmlPath);
                                    }
                                    catch { }
                                    finally { Doc = null; }
                                }
                                break;

                            case "1":
                                // With override set, the script runs in the shared transaction,
                                // and with norepeat it is skipped once OrgTables exists. Without
                                // override it runs on the master connection outside the
                                // transaction.
                                if (shouldBak)
                                {
                                    if (noRepeat)
                                    {
                                        if (existsOrigTable)
                                            continue;
                                    }
                                    client.ExeSqlFile(ref conn, ref tran, srcF, progress);
                                }
                                else
                                {
                                    //创建数据库文件，关掉备份，避免数据库空间不足
                                    UFIDA.Retail.DataExchange.ServerConfig objServerConfig = UFIDA.Retail.DataExchange.ServerConfig.GetConfigObject();
                                    string strConn = objServerConfig.GetBackConnectionString("master");
                                    using (SqlConnection objConn = new SqlConnection(strConn))
                                    {
                                        client.ExeSqlFile(objConn, srcF, progress);
                                        objConn.Close();
                                    }
                                }
                                break;
                            case "2":
                                // Related components are stopped once, before the first component
                                // is installed.
                                if (!origHasMaster)
                                {
                                    client.StopAllRelationCom(progress);
                                    origHasMaster = true;
                                }
                                // A local database without both databases uses a fixed account
                                // named after the machine. Otherwise the login dialog appears at
                                // most once, and cancelling it installs the component without an
                                // identity.
                                if (bIsLocal && HasRightDB == false)
                                {
                                    strUserName = "IRM_" + Environment.MachineName;
                                    strPassWord = "<COMPONENT_PASSWORD>";
                                    client.InstallComponent(target, srcF, progress, strUserName, strPassWord);
                                }
                                else
                                {
                                    // The dialog appears only while it has not been shown and no
                                    // credentials are known; later items reuse whatever the first
                                    // answer left.
                                    if (blShowUserName == false && string.IsNullOrEmpty(strUserName) && string.IsNullOrEmpty(strPassWord))
                                    {
                                        LoginWin frmUA = new LoginWin();
                                        frmUA.Text = HotFix.RES_STR_INFO_0023;
                                        frmUA.Desc = HotFix.RES_STR_ASK_COMRUNMODE;
                                        blShowUserName = true;
                                        if (DialogResult.OK == frmUA.ShowDialog(this))
                                        {
                                            strUserName = frmUA.UserName;
                                            strPassWord = frmUA.Password;
                                            client.InstallComponent(target, srcF, progress, strUserName, strPassWord);
                                        }
                                        else
                                        {
                                            client.InstallComponent(target, srcF, progress);
                                        }
                                    }
                                    else
                                    {
                                        client.InstallComponent(target, srcF, progress, strUserName, strPassWord);
                                    }
                                }
                                this.Refresh();
                                break;
                            case "3":
                                dir = System.IO.Path.Combine(installPath, target);
                                client.CopyDirectory(srcF, dir, progress, true);
                                break;
                            case "4":
                                dir = System.IO.Path.Combine(installPath, target);
                                client.DelFile(file, dir, progress);
                                break;
                            case "5":
                                dir = System.IO.Path.Combine(installPath, target);
                                client.DelDirectory(file, dir, progress);
                                break;
                            case "6":
                                // override lowers TopMost so the launched program is visible while
                                // it runs.
                                if (shouldBak)
                                {
                                    TopMost = false;
                                }
                                // Without workdir the program runs straight from the UpdateFile
                                // folder. With one, the path is expanded and the program is copied
                                // there first.
                                if (workDir == string.Empty)
                                {
                                    workDir = System.Windows.Forms.Application.StartupPath + "\\UpdateFile";
                                }
                                else
                                {
                                    workDir = GetRealPath(workDir);
                                    client.CopyFile(srcF, workDir, file, progress, true);
                                }
                                // target is expanded and handed to RunExeFile as its second
                                // argument.
                                target = GetRealPath(target);
                                client.RunExeFile(file, target, workDir, shouldBak, progress);
                                if (shouldBak)
                                {
                                    TopMost = true;
                                }
                                break;
                        }
                    }
                }
            }
            // Sets one identity for all components after the item loop. A missing user name leads
            // to the fixed local account or the login dialog, and any error here is swallowed so
            // the update still finishes.
            try
            {
                if (string.IsNullOrEmpty(strUserName))
                {
                    //判断是单点的还是多点的
                    if (bIsLocal && HasRightDB == false)
                    {
                        strUserName = "IRM_" + Environment.MachineName;
                        strPassWord = "<COMPONENT_PASSWORD>";
                    }
                    else
                    {
                        LoginWin frmUA = new LoginWin();
                        frmUA.Text = HotFix.RES_STR_INFO_0023;
                        frmUA.Desc = HotFix.RES_STR_ASK_COMRUNMODE;
                        blShowUserName = true;
                        if (DialogResult.OK == frmUA.ShowDialog(this))
                        {
                            strUserName = frmUA.UserName;
                            strPassWord = frmUA.Password;
                        }
                    }
                }
                if (!string.IsNullOrEmpty(strUserName))
                {
                    client.ChangeAllComponentIdentity(strUserName, strPassWord);
                }
            }
            catch
            { }
        }

        /// <summary>
        /// True only when the database of conn holds a user table named OrgTables; the scalar comes
        /// back as text and is compared with "1".
        /// </summary>
        private bool ExistsOrigTable()
        {
            string cmdText = @"SELECT 1 FROM dbo.sysobjects WHERE id=OBJECT_ID(N'[dbo].[OrgTables]') AND OBJECTPROPERTY(id,N'ISUserTable') =1";
            string dummy = client.ExecuteScalar(conn, cmdText);
            return dummy == "1";
        }

        /// <summary>
        /// Expands only the $SystemDirectory and $InstallPath tokens, so $InstallPath\bin becomes
        /// installPath followed by \bin; other text is left unchanged.
        /// </summary>
        private string GetRealPath(string origPath)
        {
            if (origPath.IndexOf("$") >= 0)
            {
                origPath = origPath.Replace("$SystemDirectory", System.Environment.SystemDirectory);
                origPath = origPath.Replace("$InstallPath", this.installPath);
            }
            return origPath;
        }

        /// <summary>
        /// Undoes applied items, using updateStep as the cursor. A RETAILFRONT item rolls back the
        /// second transaction and ends the walk, a copy item restores its file from the Bak folder,
        /// and a SQL item rolls tran back to the savepoint named by GetTranNameByStep.
        /// </summary>
        private void RollBack()
        {
            this.Cursor = Cursors.WaitCursor;
            string strXPath = "UpdateConfig/Update/Item";
            System.Xml.XmlNodeList nodeList = cfgDoc.SelectNodes(strXPath);
            for (int i = updateStep - 2; i >= 0; i = updateStep)
            {
                System.Xml.XmlElement xmlUpd = (System.Xml.XmlElement)nodeList[i];
                updateStep--;
                string itemType = xmlUpd.GetAttribute("type").ToUpper();
                string action = xmlUpd.GetAttribute("action");
                int progress = Convert.ToInt32(xmlUpd.GetAttribute("progress"));
                string target = xmlUpd.GetAttribute("target");
                string file = xmlUpd.GetAttribute("file");
                string srcF = string.Format("{0}\\UpdateFile\\{1}", Application.StartupPath, file);
                bool shouldBak = xmlUpd.GetAttribute("override") == "1";

                if (itemType.ToUpper() == "RETAILFRONT")
                {
                    if (cdxsTran != null)
                    {
                        cdxsTran.Rollback();
                        cdxsTran = null;
                    }
                    break;
                }

                switch (action)
                {
                    case "0":
                        string target1 = System.IO.Path.Combine(installPath, target);
                        string src = string.Format("{0}\\Bak\\{1}", Application.StartupPath, file);
                        client.RollBackFile(src, target1, progress);
                        break;
                    case "1":
                        string tranName = GetTranNameByStep();
                        if (tran != null && tranName != string.Empty)
                        {
                            tran.Rollback(tranName);
                        }
                        break;
                }
            }
            // After the walk the page shows the rollback message, empties the bar and enables
            // Cancel again.
            labProgress.Text = HotFix.RES_STR_INFO_0024;
            this.Cursor = Cursors.Default;
            progressBar.Value = 0;
            this.Refresh();
            btnCancel.Enabled = true;
            System.Threading.Thread.Sleep(500);
        }

        /// <summary>
        /// 把按钮设置成可用与不可用状态
        /// </summary>
        /// <param name="btnBackStyle"></param>
        /// <param name="btnNextStyle"></param>
        /// <param name="btnCancelStyle"></param>
        private void SetButtonEnable(bool btnBackStyle, bool btnNextStyle, bool btnCancelStyle)
        {
            // Besides the three button states, the cursor returns to the default arrow and focus
            // moves to Next, so callers that set a wait cursor get it reset here.
            btnBack.Enabled = btnBackStyle;
            btnNext.Enabled = btnNextStyle;
            btnCancel.Enabled = btnCancelStyle;
            btnNext.Select();
            this.Cursor = Cursors.Default;
        }

        /// <summary>
        /// 加载升级配置文件
        /// </summary>
        private XmlDocument LoadConfigXml()
        {
            // Prefers Config\<culture>\UpdateConfig.xml over Config\UpdateConfig.xml. It reads
            // Info, Note and Depend/Main into fields and controls and requires at least one
            // Update/Item. Any failure, including a missing element, is rethrown as one resource
            // message carrying the full exception text.
            const string CONFIGFileName = "UpdateConfig.xml";
            string cultureConfig = string.Format("{0}\\Config\\{1}\\{2}", System.Windows.Forms.Application.StartupPath, System.Threading.Thread.CurrentThread.CurrentCulture.Name, CONFIGFileName);
            string defaultConfig = string.Format("{0}\\Config\\{1}", System.Windows.Forms.Application.StartupPath, CONFIGFileName);


            // IntPtr.Size is 4 in a 32-bit process, whose registry view is SOFTWARE; a 64-bit
            // process reaches the 32-bit view through Wow6432Node.
            if (System.IntPtr.Size == 4)
            {
                softpath = "SOFTWARE";
            }
            else
            {
                softpath = @"SOFTWARE\Wow6432Node";
            }
            // The root is placed in front of the company and product part; later assignments
            // rebuild the whole path from softpath.
            C_RegPath = softpath + "\\" + C_RegPath;

            if (File.Exists(cultureConfig))
            {
                defaultConfig = cultureConfig;
            }
            if (!File.Exists(defaultConfig))
            {
                throw new Exception(HotFix.RES_STR_INFO_0025);
            }
            XmlDocument xmlDocument = new XmlDocument();
            try
            {
                xmlDocument.Load(defaultConfig);
                //*********************** Info *************************
                string strXPath = @"UpdateConfig/Info";
                XmlElement xmlElemInfo = (XmlElement)xmlDocument.SelectSingleNode(strXPath);
                updateSystem = xmlElemInfo.GetAttribute("system");
                hotFixVersion = xmlElemInfo.GetAttribute("version");
                innerVersion = xmlElemInfo.GetAttribute("innerversion");
                // Without innerversion, the public patch number also serves as the internal one.
                if (string.IsNullOrEmpty(innerVersion))
                {
                    innerVersion = hotFixVersion;
                }
                bAutoUpdate = xmlElemInfo.GetAttribute("autoupdate");
                bKillMMC = xmlElemInfo.GetAttribute("killMMC");
                bRestartIIS = xmlElemInfo.GetAttribute("restartIIS");
                bRestartCOM = xmlElemInfo.GetAttribute("restartCOM");
                string restartSVCLevel = xmlElemInfo.GetAttribute("restartSVCLevel");
                // A missing restartSVCLevel means no service handling.
                if (restartSVCLevel.Length == 0)
                {
                    iRestartSVCLevel = 0;
                }
                else
                {
                    iRestartSVCLevel = Convert.ToInt32(restartSVCLevel);
                }

                labVersion.Text = string.Format(HotFix.RES_STR_INFO_0026, hotFixVersion);

                //*********************** Note *************************
                strXPath = @"UpdateConfig/Note/Item";
                XmlNodeList xmlNoteNodelist = xmlDocument.SelectNodes(strXPath);
                // The first line is a header naming the system, and each Note/Item text follows on
                // its own line.
                string[] lineInfo = new String[xmlNoteNodelist.Count + 1];
                lineInfo[0] = string.Format(HotFix.RES_STR_INFO_0027, updateSystem);
                if (xmlNoteNodelist.Count > 0)
                {
                    for (int i = 0; i < lineInfo.Length - 1; i++)
                    {
                        lineInfo[i + 1] = xmlNoteNodelist[i].Attributes["text"].Value;
                    }
                }
                textItemList.Lines = lineInfo;

                //*********************** Check/Depends/Main *****************
                strXPath = @"UpdateConfig/Depend/Main";
                XmlElement xmlElemDepend = (XmlElement)xmlDocument.SelectSingleNode(strXPath);
                if (xmlElemDepend == null)
                {
                    throw new Exception(HotFix.RES_STR_INFO_0028);
                }

                installVersion = xmlElemDepend.GetAttribute("version");
                companyName = xmlElemDepend.GetAttribute("company");
                upgradeVersion = xmlElemDepend.GetAttribute("upgradeVersion");
                upgradeCompanyName = xmlElemDepend.GetAttribute("updateCompanyName");
                // For an upgrade, the registry path moves to the upgrade company's product key
                // when that key exists. Otherwise it goes back to the installed company's key,
                // provided a company is given.
                if (!string.IsNullOrEmpty(upgradeVersion))
                {
                    C_RegPath = softpath + @"\" + upgradeCompanyName + @"\" + productname;
                    Cursor = System.Windows.Forms.Cursors.WaitCursor;
                    RegistryKey reg1 = Registry.LocalMachine.OpenSubKey(C_RegPath);
                    if (reg1 == null)
                    {
                        if (companyName != "")
                        {
                            C_RegPath = softpath + @"\" + companyName + @"\" + productname;
                        }
                    }
                }


                // GetAttribute returns an empty string for a missing attribute, so the Length test
                // never sees null. fileVersion holds the numeric form of the upgrade version, or
                // of the install version when there is no upgrade.
                fileVersion = upgradeVersion.Length > 0 ? upgradeVersion : installVersion;
                fileVersion = GetNumVersion(fileVersion).ToString();
                //*********************** Update/Item *********************
                strXPath = @"UpdateConfig/Update/Item";
                if (xmlDocument.SelectSingleNode(strXPath) == null)
                {
                    throw new Exception(HotFix.RES_STR_INFO_0028);
                }
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format(HotFix.RES_STR_INFO_0029, ex.ToString()));
            }
            return xmlDocument;
        }

        /// <summary>
        /// Marks the update as failed so DoUpdate stops, starts the selected services again, and
        /// shows the failure on the finish page with Cancel relabelled and enabled.
        /// </summary>
        private void AbortUpdate()
        {
            updateError = true;
            string iisReset = System.IO.Path.Combine(System.Environment.SystemDirectory, "iisreset.exe");
            // IIS is started again whether or not restartIIS allowed it to be stopped.
            client.RunExeFile(iisReset, "/START", false);
            StartCSVC();
            btnCancel.Text = HotFix.RES_STR_INFO_0030;
            labResult.Text = HotFix.RES_STR_INFO_0002;
            labResultInfo.Text = HotFix.RES_STR_INFO_0031;
            labResultInfo.ForeColor = Color.Red;
            btnCancel.Enabled = true;
            tabControl.SelectedIndex = 3;
        }

        /// <summary>
        /// Progress callback from UpdateClient: the message is shown, and a failure asks Retry or
        /// Cancel. Retry decrements updateStep and returns before the bar moves, so DoUpdate
        /// repeats the item; Cancel aborts, and the bar is still set. progress must lie between 0
        /// and progressBar.Maximum, or setting Value throws.
        /// </summary>
        private void client_OutPutMsg(string message, int progress, bool failed)
        {
            labProgress.Text = message;
            if (failed)
            {
                System.Windows.Forms.DialogResult ret = System.Windows.Forms.MessageBox.Show(this, message, HotFix.RES_STR_TITLE_UPDATEERROR, System.Windows.Forms.MessageBoxButtons.RetryCancel, System.Windows.Forms.MessageBoxIcon.Warning);
                switch (ret)
                {
                    case System.Windows.Forms.DialogResult.Cancel:
                        AbortUpdate();
                        break;

                    case System.Windows.Forms.DialogResult.Retry:
                        updateStep--;
                        return;
                }
            }
            progressBar.Value = progress;
            this.Refresh();
            System.Windows.Forms.Application.DoEvents();
        }

        /// <summary>
        /// Finds the savepoint name for RollBack. At step 0 it is BeginUpdate when the first item
        /// is SQL, and empty otherwise. Later it is the file name without extension of the nearest
        /// SQL item before updateStep (b for b.sql), or BeginUpdate when there is none.
        /// </summary>
        private string GetTranNameByStep()
        {
            string strXPath = "UpdateConfig/Update/Item";
            System.Xml.XmlNodeList nodeList = cfgDoc.SelectNodes(strXPath);
            if (updateStep == 0)
            {
                System.Xml.XmlNode node = nodeList[updateStep];
                if (node.Attributes["action"].Value == "1")
                {
                    return "BeginUpdate";
                }
                else
                {
                    return string.Empty;
                }
            }
            for (int i = updateStep - 1; i >= 0; i--)
            {
                System.Xml.XmlNode node = nodeList[i];
                if (node.Attributes["action"].Value == "1")
                {
                    return System.IO.Path.GetFileNameWithoutExtension(node.Attributes["file"].Value);
                }
            }
            return "BeginUpdate";
        }

        /// <summary>
        /// Records the result. In front mode the database date goes into the Setting table within
        /// the shared transaction, and the file and template dates go into the front configuration.
        /// In back-office mode an upgrade moves the version key to the new version and, if needed,
        /// the product to the new company. Any exception only shows an information box, so
        /// FinishUpdate continues.
        /// </summary>
        private void WriteHotFixRecord()
        {

            try
            {
                if (bRunFront)
                {
                    #region 更新数据库备份时间
                    // Only an offline front with a local database has its database date written.
                    if (bIsLocal && (!bIsOnline))
                    {
                        string strSql = string.Format("UPDATE Setting SET fchrValue='{0}' WHERE fchrCode='DataBaseDateTime'", dataBaseDateTime.ToString("yyyy-MM-dd HH:mm:ss"));
                        client.ExeSqlString(ref conn, ref tran, strSql, 100);
                    }
                    #endregion

                    #region 写升级记录
                    XmlDocument xmlDocument = new XmlDocument();
                    string userConfigFile = string.Format("{0}/bin/{1}.config", installPath, C_UserStoreName);
                    xmlDocument.Load(userConfigFile);
                    XmlNode appSettings = xmlDocument.SelectSingleNode(@"configuration/appSettings");

                    //更新fileDateTime
                    XmlNode node = appSettings.SelectSingleNode("add[@key='fileDateTime']");
                    // The appSettings entry is created when missing and overwritten otherwise,
                    // using the same date format as the other records.
                    if (node == null)
                    {
                        XmlNode keyNode = xmlDocument.CreateElement("add");
                        XmlAttribute attribute = xmlDocument.CreateAttribute("key");
                        attribute.InnerText = "fileDateTime";
                        XmlAttribute attribute2 = xmlDocument.CreateAttribute("value");
                        attribute2.InnerText = fileDateTime.ToString("yyyy-MM-dd HH:mm:ss");
                        keyNode.Attributes.Append(attribute);
                        keyNode.Attributes.Append(attribute2);
                        appSettings.AppendChild(keyNode);
                    }
                    else
                    {
                        node.Attributes["value"].InnerText = fileDateTime.ToString("yyyy-MM-dd HH:mm:ss");
                    }

                    //更新templateDateTime
                    node = appSettings.SelectSingleNode("add[@key='templateDateTime']");
                    if (node == null)
                    {
                        XmlNode keyNode = xmlDocument.CreateElement("add");
                        XmlAttribute attribute3 = xmlDocument.CreateAttribute("key");
                        attribute3.InnerText = "templateDateTime";
                        XmlAttribute attribute4 = xmlDocument.CreateAttribute("value");
                        attribute4.InnerText = templateDateTime.ToString("yyyy-MM-dd HH:mm:ss");
                        keyNode.Attributes.Append(attribute3);
                        keyNode.Attributes.Append(attribute4);
                        appSettings.AppendChild(keyNode);
                    }
                    else
                    {
                        node.Attributes["value"].InnerText = templateDateTime.ToString("yyyy-MM-dd HH:mm:ss");
                    }
                    // The read-only attribute is cleared so a read-only file can be overwritten.
                    File.SetAttributes(userConfigFile, FileAttributes.Normal);
                    xmlDocument.Save(userConfigFile);
                    #endregion
                }
                else
                {
                    //如果没有UpgradeVersion，保持原版本不动
                    if (!string.IsNullOrEmpty(upgradeVersion))
                    {
                        // These stay null unless a product key is created under the upgrade
                        // company below; a registry change happens only when upgradeVersion is
                        // set.
                        RegistryKey companyreg = null;
                        RegistryKey companyreg1 = null;
                        //如果升级包中有公司名的属性，再进行改变公司的操作
                        if (!string.IsNullOrEmpty(upgradeCompanyName))
                        {
                            string regORG = softpath;
                            RegistryKey org = Registry.LocalMachine.OpenSubKey(regORG, true);

                            RegistryKey companyInstallreg = org.OpenSubKey(companyName, true);
                            RegistryKey companyupgradereg = org.OpenSubKey(upgradeCompanyName, true);

                            // When the upgrade company has no key yet, the whole installed company
                            // tree is copied under the new name and the old tree deleted.
                            if (companyupgradereg == null)
                            {
                                //升级企业节点不存在时创建
                                companyupgradereg = org.CreateSubKey(upgradeCompanyName);//创建
                                //把当前企业节点copy到升级企业节点
                                copyregist(companyupgradereg, companyInstallreg);
                                //删除安装企业节点
                                org.DeleteSubKeyTree(companyName);
                                //修改更新企业名
                                companyName = upgradeCompanyName;
                            }
                            else
                            {
                                //如果产品是同一个产品
                                if (companyName != upgradeCompanyName)
                                {
                                    // When both company keys exist and differ, the product key is
                                    // created under the upgrade company only if it is missing. It
                                    // is then filled from the installed product, and the installed
                                    // company tree is deleted.
                                    C_RegPath = softpath + @"\" + upgradeCompanyName + @"\" + productname;
                                    companyreg = Registry.LocalMachine.OpenSubKey(C_RegPath, true);
                                    if (companyreg == null)
                                    {
                                        //在升级企业节点下创建安装产品节点
                                        companyreg = companyupgradereg.CreateSubKey(productname);
                                        //修改C_RegPath值为当前企业节点
                                        C_RegPath = softpath + @"\" + companyName + @"\" + productname;
                                        //获取安装节点，copy到升级产品节点，删除升级企业下安装产品节点
                                        companyreg1 = Registry.LocalMachine.OpenSubKey(C_RegPath, true);
                                        //copy注册信息
                                        copyregist(companyreg, companyreg1);
                                        //删除安装企业节点
                                        org.DeleteSubKeyTree(companyName);
                                        //修改更新企业名
                                        companyName = upgradeCompanyName;
                                    }
                                }
                            }
                        }
                        // After any move, the path names the current company's product key.
                        C_RegPath = softpath + @"\" + companyName + @"\" + productname;

                        RegistryKey companyFrontreg = Registry.LocalMachine.OpenSubKey(C_RegPath, true);
                        RegistryKey reg1 = null;
                        // A product key created just now is read through companyreg; otherwise the
                        // existing product key is read directly.
                        if (companyreg != null) //第一次在重新创建安装产品节点
                        {

                            reg1 = companyreg.OpenSubKey(currentVersion, true);//之前版本
                        }
                        else//再次升级，会存在安装节点，直接操作安装节点
                        {
                            reg1 = companyFrontreg.OpenSubKey(currentVersion, true);
                        }

                        // Values of the old version key are copied as strings into the new version
                        // key before the old key is deleted, so non-string values are stored as
                        // text.
                        RegistryKey reg2 = companyFrontreg.CreateSubKey(upgradeVersion);//创建新版本
                        string[] regItemName = reg1.GetValueNames();
                        int j = 0;
                        for (; j < regItemName.Length; j++)
                        {
                            reg2.SetValue(regItemName[j], reg1.GetValue(regItemName[j]).ToString(), RegistryValueKind.String);
                        }
                        companyFrontreg.DeleteSubKeyTree(currentVersion);  //删除旧版本
                        // Both version fields now name the upgrade version.
                        installVersion = currentVersion = upgradeVersion;//修改安装版本为当前升级版本
                    }
                }
            }
            catch (Exception)
            {
                MessageBox.Show(this, HotFix.RES_STR_INFO_REGERROR, HotFix.RES_STR_TITLE_INFOMATION, MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Recursively recreates the subkeys of companyKey under upCompanyNameKey, writing every
        /// value as a string. Values held directly on companyKey itself are not copied, and a null
        /// source copies nothing.
        /// </summary>
        public void copyregist(RegistryKey upCompanyNameKey, RegistryKey companyKey)
        {
            if(companyKey==null)
            {
                return;
            }
            string[] subkeysName = companyKey.GetSubKeyNames();
            foreach (string subKeyName in subkeysName)
            {
                RegistryKey subkeyread = companyKey.OpenSubKey(subKeyName);
                RegistryKey subkeywrite = upCompanyNameKey.CreateSubKey(subKeyName);
                if (subkeyread != null)
                {
                    string[] subValuesName = subkeyread.GetValueNames();
                    for (int i = 0; i < subValuesName.Length; i++)
                    {
                        subkeywrite.SetValue(subValuesName[i], subkeyread.GetValue(subValuesName[i]).ToString(), RegistryValueKind.String);
                    }
                    if (subkeyread.GetSubKeyNames() != null && subkeyread.GetSubKeyNames().Length > 0)
                    {
                        copyregist(subkeywrite, subkeyread);
                    }
                }
            }
        }

        /// <summary>
        /// Completes the update. Records are written; in back-office mode the patch list is
        /// updated, IIS and services are restarted, and a follow-up program may run. Transactions
        /// are committed only when updateStep reached maxStep.
        /// </summary>
        private void FinishUpdate()
        {
            string strSql;
            WriteHotFixRecord();
            if (!bRunFront)
            {
                // A plain hotfix adds its internal and public numbers with the current time, or
                // refreshes the time when the internal number is already listed; an upgrade
                // empties the list instead. Quotes are doubled so the numbers fit in SQL literals.
                if (string.IsNullOrEmpty(upgradeVersion))
                {
                    strSql = string.Format
                           (
                           @"IF NOT EXISTS(SELECT 1 FROM U8DRP_Template.dbo.BugNoList WHERE fchrBugNo='{0}') INSERT U8DRP_Template.dbo.BugNoList(fchrBugNo,fchrExportBugNo,fdtmDateTime, fintType) VALUES('{0}','{1}',GetDate(),0)ELSE UPDATE U8DRP_Template.dbo.BugNoList SET fdtmDateTime=GetDate() WHERE fchrBugNo='{0}'",
                           (innerVersion ?? string.Empty).Replace("'", "''"),
                           (hotFixVersion ?? string.Empty).Replace("'", "''")
                           );
                }
                else
                {
                    strSql = "TRUNCATE TABLE U8DRP_Template.dbo.BugNoList";
                }
                client.ExeSqlString(ref conn, ref tran, strSql, 100);
                //试图启动应用程序池和IIS，如果失败，系统要求手动启动IIS
                string iisReset = System.IO.Path.Combine(System.Environment.SystemDirectory, "iisreset.exe");
                if (string.IsNullOrEmpty(bRestartIIS) || bRestartIIS.ToLower() == "true")
                {
                    client.RunExeFile(iisReset, "/Start", false);
                    client.SetAppPoolAndSite();
                }
                StartCSVC();
                // A version-to-version package can run a follow-up program: for RM-1000TO1010 the
                // text after TO gives RM-1010-001.exe, which runs from the UpdateFile folder when
                // present.
                if (hotFixVersion.IndexOf("TO") != -1)
                {
                    string pName = string.Format("RM-{0}-001.exe", hotFixVersion.Substring(hotFixVersion.IndexOf("TO") + 2));
                    string dir = System.Windows.Forms.Application.StartupPath + "\\UpdateFile";
                    if (System.IO.File.Exists(dir + @"\" + pName))
                    {
                        bool shouldBak = true;
                        if (shouldBak)
                        {
                            TopMost = false;
                        }
                        client.RunExeFile(pName, "", dir, shouldBak, progressBar.Maximum);
                        if (shouldBak)
                        {
                            TopMost = true;
                        }
                    }
                }
            }
            // Only a loop that reached its last item commits. The bar is then filled, Next is
            // enabled and the backups are deleted.
            if (maxStep == updateStep)
            {
                if (tran != null)
                {
                    tran.Commit();
                }
                if (cdxsTran != null)
                {
                    cdxsTran.Commit();
                }
                labProgress.Text = HotFix.RES_STR_INFO_0032;
                progressBar.Value = progressBar.Maximum;
                this.Refresh();
                SetButtonEnable(false, true, false);
                RemoveBakFile();
            }
        }

        /// <summary>
        /// 删除备份的文件
        /// </summary>
        private void RemoveBakFile()
        {
            // Deletes the Bak folder recursively, ignoring any failure.
            string backPath = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "Bak");
            try
            {
                if (System.IO.Directory.Exists(backPath))
                {
                    System.IO.Directory.Delete(backPath, true);
                }
            }
            catch
            {
            }
        }


        /// <summary>
        /// Reports whether any service selected by iRestartSVCLevel is not stopped, trying the
        /// lookup up to five times; a service that is not found counts as stopped.
        /// </summary>
        private bool IsRunning()
        {
            bool blIsRunning = false;
            if (iRestartSVCLevel == 0)
            {
                return blIsRunning;
            }
            for (int i = 0; i < serviceList.Length; i++)
            {
                if (i <= iRestartSVCLevel)
                {
                    if ((iRestartSVCLevel == 2) ? (i == 2) : true)
                    {
                        ServiceController svc = null;
                        for (int j = 5; svc == null && j > 0; j--)
                        {
                            svc = GetServiceControllerByName(serviceList[i]);
                        }
                        if (svc != null && svc.Status != ServiceControllerStatus.Stopped)
                        {
                            blIsRunning = true;
                            break;
                        }
                        else
                        {
                            svc = null;
                        }
                    }
                }
            }
            return blIsRunning;
        }

        /// <summary>
        /// 确保能关掉连销服务
        /// </summary>
        private void StopCSVC()
        {
            // Stops each selected service that is not stopped and waits for it. A failure is
            // written to the event log under the service's name, and all other errors are
            // swallowed.
            if (iRestartSVCLevel == 0)
            {
                return;
            }
            // TimeSpan ticks are 100 nanoseconds, so 6 × 10 × 1,000,000 = 60,000,000 ticks is six
            // seconds.
            long timeout = 6 * 10 * 1000000;//6s
            try
            {
                for (int i = 0; i < serviceList.Length; i++)
                {
                    if (i <= iRestartSVCLevel)
                    {
                        if ((iRestartSVCLevel == 2) ? (i == 2) : true)
                        {
                            ServiceController svc = null;
                            for (int j = 5; svc == null && j > 0; j--)
                            {
                                svc = GetServiceControllerByName(serviceList[i]);
                            }
                            if (svc != null && svc.Status != ServiceControllerStatus.Stopped)
                            {
                                try
                                {
                                    svc.Stop();
                                    svc.WaitForStatus(ServiceControllerStatus.Stopped, new TimeSpan(timeout));
                                }
                                catch
                                {
                                    EventLog.WriteEntry(svc.ServiceName, HotFix.RES_STR_INFO_CHECKSERVICE, EventLogEntryType.Warning);
                                }
                            }
                            svc = null;
                        }
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// 确保能运行连销服务
        /// </summary>
        private void StartCSVC()
        {
            // Mirrors StopCSVC: starts each selected service that is not running and waits up to
            // six seconds for it.
            if (iRestartSVCLevel == 0)
            {
                return;
            }
            long timeout = 6 * 10 * 1000000;//6s
            try
            {
                ServiceController svc = null;
                for (int i = 0; i < serviceList.Length; i++)
                {
                    if (i <= iRestartSVCLevel)
                    {
                        if ((iRestartSVCLevel == 2) ? (i == 2) : true)
                        {
                            for (int j = 5; svc == null && j > 0; j--)
                            {
                                svc = GetServiceControllerByName(serviceList[i]);
                            }
                            if (svc != null && svc.Status != ServiceControllerStatus.Running)
                            {
                                try
                                {
                                    svc.Start();
                                    svc.WaitForStatus(ServiceControllerStatus.Running, new TimeSpan(timeout));
                                }
                                catch
                                {
                                    EventLog.WriteEntry(svc.ServiceName, HotFix.RES_STR_INFO_CHECKSERVICE, EventLogEntryType.Warning);
                                }
                            }
                            svc = null;
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// 杀特定的进程
        /// </summary>
        private bool KillProcess(string processName)
        {
            // Returns true when at least one matching process was killed. GetProcessesByName
            // matches names without the extension, so mmc.exe becomes mmc. Each kill is followed
            // by a one-second wait, and any exception returns false.
            try
            {
                int killed = 0;
                processName = System.IO.Path.GetFileNameWithoutExtension(processName);
                Process[] mss = System.Diagnostics.Process.GetProcessesByName(processName);
                foreach (Process ms in mss)
                {
                    ms.Kill();
                    killed++;
                    Thread.Sleep(1000);
                }
                if (killed > 0)
                    return true;
            }
            catch { }
            return false;
        }

        /// <summary>
        /// 得到服务实例
        /// </summary>
        /// <param name="serviceName"></param>
        /// <returns></returns>
        private ServiceController GetServiceControllerByName(string serviceName)
        {
            // Returns the first service whose name matches exactly, or null when none is
            // installed.
            ServiceController controller = null;
            foreach (ServiceController svc in ServiceController.GetServices())
            {
                if (svc.ServiceName == serviceName)
                {
                    controller = svc;
                    break;
                }
            }
            return controller;
        }

        #endregion

        private void tabControl_Selected(object sender, System.Windows.Forms.TabControlEventArgs e)
        {
            if (btnNext.Text == HotFix.RES_STR_INFO_0001)
            {
                tabControl.SelectedIndex = 4;
            }
        }

        /// <summary>
        /// 升级完后启动
        /// </summary>
        private void RunFrontProgram()
        {
            // Relaunches the user desktop if it was running, otherwise the control panel if it
            // was; the working directory is the program's own folder.
            string strExe = string.Empty;
            if (bRestartUserDesktop)
            {
                strExe = string.Format(@"{0}\UserDesktop\{1}", installPath, C_UserDecktopName);
            }
            else if (bRestartStore)
            {
                strExe = string.Format(@"{0}\bin\{1}", installPath, C_UserStoreName);
            }
            if (strExe != string.Empty)
            {
                System.Diagnostics.Process p = new Process();
                p.StartInfo.FileName = strExe;
                p.StartInfo.WorkingDirectory = System.IO.Path.GetDirectoryName(strExe);
                p.StartInfo.WindowStyle = ProcessWindowStyle.Normal;
                p.Start();
                System.Windows.Forms.Application.DoEvents();
            }
        }

        /// <summary>
        /// Sets every control text from the HotFix resources for the current UI culture; designer
        /// texts serve only as defaults until this runs.
        /// </summary>
        private void ApplyUIText()
        {
            btnBack.Text = HotFix.RES_STR_CONTROL_FormMain_btnBack_Text;
            btnNext.Text = HotFix.RES_STR_CONTROL_FormMain_btnNext_Text;
            btnCancel.Text = HotFix.RES_STR_CONTROL_FormMain_btnCancel_Text;

            tabWelcome.Text = HotFix.RES_STR_CONTROL_FormMain_tabWelcome_Text;
            labVersion.Text = HotFix.RES_STR_CONTROL_FormMain_labVersion_Text;
            label3.Text = HotFix.RES_STR_CONTROL_FormMain_label3_Text;
            labInfo.Text = HotFix.RES_STR_CONTROL_FormMain_labInfo_Text;

            tabCheck.Text = HotFix.RES_STR_CONTROL_FormMain_tabCheck_Text;
            labDataBaseTime.Text = HotFix.RES_STR_CONTROL_FormMain_labDataBaseTime_Text;
            labHotTitle.Text = HotFix.RES_STR_CONTROL_FormMain_labHotTitle_Text;
            labInstallVer.Text = HotFix.RES_STR_CONTROL_FormMain_labInstallVer_Text;
            labInstallPath.Text = HotFix.RES_STR_CONTROL_FormMain_labInstallPath_Text;
            lblTitle1.Text = HotFix.RES_STR_CONTROL_FormMain_lblTitle1_Text;

            tabUpdate.Text = HotFix.RES_STR_CONTROL_FormMain_tabUpdate_Text;
            labProgress.Text = HotFix.RES_STR_CONTROL_FormMain_labProgress_Text;
            lblTitle2.Text = HotFix.RES_STR_CONTROL_FormMain_lblTitle2_Text;
            label4.Text = HotFix.RES_STR_CONTROL_FormMain_label4_Text;

            tabFinish.Text = HotFix.RES_STR_CONTROL_FormMain_tabFinish_Text;
            label8.Text = HotFix.RES_STR_CONTROL_FormMain_label8_Text;
            labResultInfo.Text = HotFix.RES_STR_CONTROL_FormMain_labResultInfo_Text;
            labResult.Text = HotFix.RES_STR_CONTROL_FormMain_labResult_Text;

            this.Text = HotFix.RES_STR_CONTROL_FormMain_Text;
        }

        /// <summary>
        /// Only en-us swaps in the English images; every other culture keeps the designer images.
        /// </summary>
        private void ApplyUIImage()
        {
            if (string.Equals(Thread.CurrentThread.CurrentUICulture.Name, "en-us", StringComparison.CurrentCultureIgnoreCase))
            {
                pictureBox1.Image = global::UFIDA.Retail.HotFix.Properties.Resources.Left_en;
                pictureBox4.Image = global::UFIDA.Retail.HotFix.Properties.Resources.Left_en;
                pictureBox2.Image = global::UFIDA.Retail.HotFix.Properties.Resources.Top_en;
                pictureBox3.Image = global::UFIDA.Retail.HotFix.Properties.Resources.Top_en;
            }
        }

    }
}
