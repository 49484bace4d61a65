/*
 * Runs a step-by-step configuration dialog. A fixed, ordered list of IConfigurationControl pages
 * is shown one at a time in the central panel, and the left panel lists every page title with the
 * current one in red. Back and Next first ask the current page to Configure, so a page that
 * rejects its input blocks both moves. Finish runs Configure on every page and only then saves the
 * shared AppConfig singleton, which is reloaded when the form opens and on Cancel. The other
 * private methods are install-time helpers: they build shell shortcuts through the WSH COM
 * library, remove old startup links, edit a registry value, grant a database login and register
 * two print controls with regsvr32, and most of them log failures through Logger instead of
 * throwing.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Diagnostics;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using Microsoft.Win32;
using IWshRuntimeLibrary;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using UFIDA.Retail.Configuration.Properties;

namespace UFIDA.Retail.Configuration
{
	public class FrmConfigurationWizzard : Form
	{
		#region 构造方法
		private System.ComponentModel.IContainer components;
		private FlowLayoutPanel flowLayoutPanelBottom;
		private Button btnCancel;
		private Button btnFinish;
		private Button btnNext;
		private Button btnBack;
		private FlowLayoutPanel flowLayoutPanelLeft;
		private Panel panelMain;
		private Button btnReset;
		private Panel panelHelp;
		private Label labelHelp;
		private Label label1;
		/// <summary>
		/// Not created by InitializeComponent; the title-label mouse handlers create it on first
		/// use and then share it across all labels.
		/// </summary>
		private ToolTip tip;

		/// <summary>
		/// The designer container is disposed only on explicit disposal (disposing is true), not on
		/// the finalizer path.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Windows 窗体设计器生成的代码
		/// <summary>
		/// The bottom panel flows right-to-left, so Cancel, added first, sits at the right edge and
		/// Reset, added last, at the left. Cancel is also the form's CancelButton, so pressing Esc
		/// runs btnCancel_Click.
		/// </summary>
		private void InitializeComponent()
		{
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmConfigurationWizzard));
            this.flowLayoutPanelBottom = new System.Windows.Forms.FlowLayoutPanel();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnFinish = new System.Windows.Forms.Button();
            this.btnNext = new System.Windows.Forms.Button();
            this.btnBack = new System.Windows.Forms.Button();
            this.btnReset = new System.Windows.Forms.Button();
            this.panelMain = new System.Windows.Forms.Panel();
            this.panelHelp = new System.Windows.Forms.Panel();
            this.labelHelp = new System.Windows.Forms.Label();
            this.flowLayoutPanelLeft = new System.Windows.Forms.FlowLayoutPanel();
            this.label1 = new System.Windows.Forms.Label();
            this.flowLayoutPanelBottom.SuspendLayout();
            this.panelHelp.SuspendLayout();
            this.SuspendLayout();
            // 
            // flowLayoutPanelBottom
            // 
            this.flowLayoutPanelBottom.Controls.Add(this.btnCancel);
            this.flowLayoutPanelBottom.Controls.Add(this.btnFinish);
            this.flowLayoutPanelBottom.Controls.Add(this.btnNext);
            this.flowLayoutPanelBottom.Controls.Add(this.btnBack);
            this.flowLayoutPanelBottom.Controls.Add(this.btnReset);
            this.flowLayoutPanelBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.flowLayoutPanelBottom.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
            this.flowLayoutPanelBottom.Location = new System.Drawing.Point(0, 316);
            this.flowLayoutPanelBottom.Name = "flowLayoutPanelBottom";
            this.flowLayoutPanelBottom.Padding = new System.Windows.Forms.Padding(3);
            this.flowLayoutPanelBottom.Size = new System.Drawing.Size(554, 39);
            this.flowLayoutPanelBottom.TabIndex = 0;
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(470, 6);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 24);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnFinish
            // 
            this.btnFinish.Location = new System.Drawing.Point(389, 6);
            this.btnFinish.Name = "btnFinish";
            this.btnFinish.Size = new System.Drawing.Size(75, 24);
            this.btnFinish.TabIndex = 1;
            this.btnFinish.Text = "完成(&F)";
            this.btnFinish.UseVisualStyleBackColor = true;
            this.btnFinish.Click += new System.EventHandler(this.btnFinish_Click);
            // 
            // btnNext
            // 
            this.btnNext.Location = new System.Drawing.Point(308, 6);
            this.btnNext.Name = "btnNext";
            this.btnNext.Size = new System.Drawing.Size(75, 24);
            this.btnNext.TabIndex = 0;
            this.btnNext.Text = "下一步(&N)";
            this.btnNext.UseVisualStyleBackColor = true;
            this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
            // 
            // btnBack
            // 
            this.btnBack.Location = new System.Drawing.Point(227, 6);
            this.btnBack.Name = "btnBack";
            this.btnBack.Size = new System.Drawing.Size(75, 24);
            this.btnBack.TabIndex = 3;
            this.btnBack.Text = "上一步(&B)";
            this.btnBack.UseVisualStyleBackColor = true;
            this.btnBack.Click += new System.EventHandler(this.btnBack_Click);
            // 
            // btnReset
            // 
            this.btnReset.Location = new System.Drawing.Point(146, 6);
            this.btnReset.Name = "btnReset";
            this.btnReset.Size = new System.Drawing.Size(75, 24);
            this.btnReset.TabIndex = 4;
            this.btnReset.Text = "默认值(&R)";
            this.btnReset.UseVisualStyleBackColor = true;
            this.btnReset.Click += new System.EventHandler(this.btnReset_Click);
            // 
            // panelMain
            // 
            this.panelMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelMain.Location = new System.Drawing.Point(165, 41);
            this.panelMain.Name = "panelMain";
            this.panelMain.Size = new System.Drawing.Size(389, 273);
            this.panelMain.TabIndex = 2;
            // 
            // panelHelp
            // 
            this.panelHelp.Controls.Add(this.labelHelp);
            this.panelHelp.Dock = System.Windows.Forms.DockStyle.Top;
            this.panelHelp.Location = new System.Drawing.Point(165, 0);
            this.panelHelp.Name = "panelHelp";
            this.panelHelp.Size = new System.Drawing.Size(389, 41);
            this.panelHelp.TabIndex = 3;
            // 
            // labelHelp
            // 
            this.labelHelp.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labelHelp.Location = new System.Drawing.Point(6, 9);
            this.labelHelp.Name = "labelHelp";
            this.labelHelp.Size = new System.Drawing.Size(374, 29);
            this.labelHelp.TabIndex = 0;
            this.labelHelp.Text = "帮助信息";
            // 
            // flowLayoutPanelLeft
            // 
            this.flowLayoutPanelLeft.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("flowLayoutPanelLeft.BackgroundImage")));
            this.flowLayoutPanelLeft.BackgroundImageLayout = ImageLayout.Stretch;
            this.flowLayoutPanelLeft.Dock = System.Windows.Forms.DockStyle.Left;
            this.flowLayoutPanelLeft.FlowDirection = System.Windows.Forms.FlowDirection.TopDown;
            this.flowLayoutPanelLeft.Location = new System.Drawing.Point(0, 0);
            this.flowLayoutPanelLeft.Name = "flowLayoutPanelLeft";
            this.flowLayoutPanelLeft.Padding = new System.Windows.Forms.Padding(5, 20, 0, 0);
            this.flowLayoutPanelLeft.Size = new System.Drawing.Size(165, 316);
            this.flowLayoutPanelLeft.TabIndex = 1;
            // 
            // label1
            // 
            this.label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.label1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.label1.Location = new System.Drawing.Point(165, 314);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(389, 2);
            this.label1.TabIndex = 4;
            // 
            // FrmConfigurationWizzard
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(554, 355);
            this.Controls.Add(this.panelMain);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.panelHelp);
            this.Controls.Add(this.flowLayoutPanelLeft);
            this.Controls.Add(this.flowLayoutPanelBottom);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmConfigurationWizzard";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "配置向导";
            this.Load += new System.EventHandler(this.FrmConfigurationWizzard_Load);
            this.flowLayoutPanelBottom.ResumeLayout(false);
            this.panelHelp.ResumeLayout(false);
            this.ResumeLayout(false);

		}
		#endregion


		/// <summary>
		/// The order matters: the page list must exist and currentStep must be 0 before
		/// BindWizzardPage indexes the list. LoadSettings runs after the first bind, so the start
		/// page's LoadConfiguration runs before the reload, while later pages read the reloaded
		/// settings when they are bound.
		/// </summary>
		public FrmConfigurationWizzard()
		{
			InitializeComponent();
			ApplyUIText();

			this.CreateWizzardPages();

			this.currentStep = 0;
			this.BindWizzardPage();
			this.btnNext.Focus();

			AppConfig.Instance.LoadSettings();    // 每次都装载一遍
		}

		#endregion

		#region 设计器属性
        /// <summary>
        /// The first entry is treated as the start page and the last as the finish page, and button
        /// visibility depends on those two positions.
        /// </summary>
        private List<IConfigurationControl> wizzardPageList;
        /// <summary>
        /// Stays within 0..Count-1 because Next is hidden on the last page and Back returns early
        /// at 0.
        /// </summary>
        private int currentStep;
		#endregion

		/// <summary>
		/// Seven pages are created once and kept for the form's lifetime. Their order sets both the
		/// navigation order and the order in which Finish calls Configure.
		/// </summary>
		private void CreateWizzardPages()
		{
            wizzardPageList = new List<IConfigurationControl>();
            wizzardPageList.Add(new UCWizzardStart());
            wizzardPageList.Add(new UCDatabaseConfiguration());  // 数据库配置
            wizzardPageList.Add(new UCServerConfiguration());
            wizzardPageList.Add(new UCStoreWebServiceConfiguration());
            wizzardPageList.Add(new UCPrintConfiguration());   // 打印配置
            wizzardPageList.Add(new UCEquipmentManage()); // 外设管理
            wizzardPageList.Add(new UCWizzardFinish());
		}

		//绑定页面，在一个容器下添加1个子容器（只绑定1个页面，缓冲页面则丢弃，下次结点到回来也刷新一遍）
		private void BindWizzardPage()
		{
            this.BindWizzardPageTitle();
            // The previous page is only removed from the panel and stays in the list, so its
            // instance is reused when the user navigates back to it.
            this.panelMain.Controls.Clear();  
            // Every list entry must also be a Control; otherwise ctrl is null and setting Dock
            // throws.
            Control ctrl = wizzardPageList[currentStep] as Control;
            ctrl.Dock = DockStyle.Fill;
            this.panelMain.Controls.Add(ctrl);
            this.labelHelp.Text = CurrentWizzardItem.HelpText;
            SetButtonStatus();
            IConfigurationControl config = ctrl as IConfigurationControl;
            if (config != null)
            {
                // Runs on every bind, so a page reloads its fields from configuration each time it
                // is shown, not only the first time.
                config.LoadConfiguration();    
            }
		}

        /// <summary>
        /// With seven pages: step 0 shows only Next; steps 1–5 show Back, Next, Finish and Reset;
        /// step 6 shows Back and Finish. Cancel is always visible.
        /// </summary>
        private void SetButtonStatus()
        {
            this.btnBack.Visible = !this.IsFirstStep();
            this.btnNext.Visible = !this.IsLastStep();
            this.btnFinish.Visible = !this.IsFirstStep();
            this.btnReset.Visible = !this.IsFirstStep() && !this.IsLastStep();
        }

		//判断是最后一个结点
		private bool IsLastStep()
		{
            // With the seven pages created above, the last step is index 6.
            return this.currentStep == this.wizzardPageList.Count - 1;
		}

		//对于第一个页面
		private bool IsFirstStep()
		{
			return this.currentStep == 0;
		}

		//获取导航的绑定名字
		private void BindWizzardPageTitle()
		{
			// All title labels are rebuilt on every bind rather than recoloured, so only the label
			// at currentStep ends up red.
			this.flowLayoutPanelLeft.Controls.Clear();

            for (int i = 0; i < this.wizzardPageList.Count; i++)
			{
                IConfigurationControl config = this.wizzardPageList[i];
				Label label = new Label();
                label.Text = config.Title;   
                label.Font = new Font("宋体", 9, FontStyle.Bold);
                label.BackColor = Color.Transparent;
                if (i == this.currentStep)
                {
                    label.ForeColor = Color.Red;
                }
                // Long titles are cut off with an ellipsis; the mouse handlers below show the full
                // title as a tooltip.
                label.AutoEllipsis = true;

                this.flowLayoutPanelLeft.Controls.Add(label);

                label.MouseEnter += new EventHandler(Ctrl_MouseEnter);
                label.MouseLeave += new EventHandler(Ctrl_MouseLeave);
            }
		}

        /// <summary>
        /// Shows the hovered label's full text in the shared tooltip; senders that are not a Label
        /// are ignored.
        /// </summary>
        void Ctrl_MouseEnter(object sender, EventArgs e)
        {
            if (this.tip == null)
            {
                this.tip = new ToolTip();
            }
            if (sender is Label)
            {
                Label label = sender as Label;
                string text = label.Text;
                tip.SetToolTip(label, text);
            }
        }

        void Ctrl_MouseLeave(object sender, EventArgs e)
        {
            if (this.tip == null)
            {
                this.tip = new ToolTip();
            }
            Control ctrl = sender as Control;
            // Setting an empty string removes the tooltip text for this control until the next
            // MouseEnter.
            tip.SetToolTip(ctrl, "");
        }

		/// <summary>
		/// Indexes the list directly, so it throws if currentStep is out of range; the navigation
		/// handlers keep it in range.
		/// </summary>
		private IConfigurationControl CurrentWizzardItem
		{
			get
			{
                return this.wizzardPageList[this.currentStep];
			}
		}

		private void btnCancel_Click(object sender, EventArgs e)
		{
			// Reloading returns the shared AppConfig instance to the stored settings, so changes
			// that were not saved do not persist in memory after the dialog closes.
			AppConfig.Instance.LoadSettings();  // 取消时重新装载一遍
			this.Close();
		}

		// 完成
		private void btnFinish_Click(object sender, EventArgs e)
		{
            // Every page is asked to Configure in list order, including pages the user never
            // opened. The first page that returns false stops Finish, leaving the dialog open and
            // nothing saved.
            foreach (IConfigurationControl config in this.wizzardPageList)
			{
                if (!config.Configure())
				{
                    return;
				}
			}

            // The save runs only after all pages accept their input. If it fails, an error from
            // resources is shown and the dialog stays open.
            bool saved = AppConfig.Instance.SaveSettings();
            if (!saved)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Configuration.RES_STR_INFO_0004);
                return;
            }

            // Setting OK lets a caller of ShowDialog tell a completed wizard from Cancel, which
            // keeps the designer's Cancel result.
            this.DialogResult = DialogResult.OK;
            this.Close();
		}

		/// <summary>
		/// Opens the HKCR key with write access and deletes its "command" value if the key exists.
		/// Errors, such as no access or the value being absent, are logged and swallowed.
		/// </summary>
		private void EditHotFixFile()
		{
			try
			{
				RegistryKey key = Registry.ClassesRoot.OpenSubKey(@"AutoUpdate\shell\open\command", true);
				if (key != null)
					key.DeleteValue(@"command");
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
			}
		}

		private void GrandASPNET()
		{
			SQLServerAgent agent = new SQLServerAgent();
            // Path.Combine inserts a backslash, giving a MACHINE\ASPNET-style login name.
            string loginName = Path.Combine(Environment.MachineName, "ASPNET");
            string connectionString = AppConfig.Instance.GetConnectionString();
            // A false result is logged with the agent's message. This method has no try/catch, so
            // any exception from the agent reaches the caller.
            bool result = agent.GrandLogin(connectionString, loginName);
			if (result == false)
			{
				Logger.WriteLine(agent.ErrorMessage);
			}
		}

		private void CreateShortcut()
		{
			try
			{
				// The bin directory is resolved relative to the running executable's folder.
				string binDirectory = Path.Combine(Application.StartupPath, @"..\bin");
				ShortcutCreator sc = new ShortcutCreator();
				sc.BinDirectory = binDirectory;
				sc.CreateShortcut();
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
			}
		}

		//在启动菜单里创建
		private void CreateUninstallShortcut()
		{
			// The link goes into nested folders under the user's Programs menu; CreateShortcut
			// creates any missing folders.
			string targetPath = Path.Combine(Application.StartupPath, "UFIDA.Retail.Uninstall.exe");     // 卸载程序  
			string workingDirectory = Path.GetDirectoryName(targetPath);//工作目录
			int windowStyle = 1;
			string description = "星河U8+连锁零售管理系统卸载门店客户端";
			// ", 0" selects the first icon embedded in the target executable.
			string iconLocation = targetPath + ", 0";                                   // 图标路径
			string shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs), "星河U8+连锁零售管理系统\\门店客户端\\卸载门店客户端.lnk");
			this.CreateShortcut(shortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);
		}

		private void CreateUserDesktopShortcut()
		{
			// FileInfo.FullName resolves the "..\" segment, so the shortcut stores an absolute
			// target path.
			string targetPath = new FileInfo(Path.Combine(Application.StartupPath, @"..\UserDesktop\UFIDA.Retail.UserDesktop.exe")).FullName;     // 系统控制台
			string workingDirectory = Path.GetDirectoryName(targetPath);//工作目录
			int windowStyle = 1;
			string description = "星河U8+连锁零售管理系统系统控制台";
			string iconLocation = targetPath + ", 0";                                   // 图标路径
			string shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs), "星河U8+连锁零售管理系统\\门店客户端\\工具\\系统控制台.lnk");
			this.CreateShortcut(shortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);
		}

		private void CreateAutoUpdateShortcut()
		{
			string targetPath = new FileInfo(Path.Combine(Application.StartupPath, @"..\AutoUpdate\UFIDA.Retail.AutoUpdate.exe")).FullName;
			string workingDirectory = Path.GetDirectoryName(targetPath);//工作目录
			int windowStyle = 1;
			string description = "星河U8+连锁零售管理系统自动升级服务";
			string iconLocation = targetPath + ", 0";
			string shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs), "星河U8+连锁零售管理系统\\门店客户端\\工具\\门店自动升级服务.lnk");
			this.CreateShortcut(shortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);
		}

		private void CreateDatabaseManagementShortcut()
		{
			string targetPath = new FileInfo(Path.Combine(Application.StartupPath, @"..\Tools\UFIDA.Retail.DatabaseManagement.exe")).FullName;
			string workingDirectory = Path.GetDirectoryName(targetPath);//工作目录
			int windowStyle = 1;
			string description = "星河U8+连锁零售管理系统数据库工具";
			string iconLocation = targetPath + ", 0";
			string shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs), "星河U8+连锁零售管理系统\\门店客户端\\工具\\数据库工具.lnk");
			this.CreateShortcut(shortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);
		}

		private void CreateMainApplicationShortcut()
		{
			string targetPath = new FileInfo(Path.Combine(Application.StartupPath, "UFIDA.Retail.ControlPanel.exe")).FullName;
			string workingDirectory = Path.GetDirectoryName(targetPath);//工作目录
			int windowStyle = 1;
			string description = "星河U8+连锁零售管理系统门店客户端";
			string iconLocation = targetPath + ", 0";
			// Deletes an earlier desktop link located under the parent of the common application
			// data folder before writing the current user's links.
			string shortcutPath = Path.Combine(new DirectoryInfo(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)).Parent.FullName, "桌面\\门店客户端.lnk");
            RemoveFile(shortcutPath);

			shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "门店客户端.lnk");
			// The same target gets two links: one on the current user's desktop and one in the
			// Programs menu.
			this.CreateShortcut(shortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);

			shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs), "星河U8+连锁零售管理系统\\门店客户端\\门店客户端.lnk");
			this.CreateShortcut(shortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);
		}

		/// <summary>
		/// Replaces any existing link, creates the folder chain, and saves a new .lnk through WSH.
		/// Any exception is logged and reported as false rather than thrown.
		/// </summary>
		public bool CreateShortcut(string shortcutPath, String targetPath, String workingDirectory,
			int windowStyle, String description, String iconLocation)
		{
            try
            {
                if (File.Exists(shortcutPath))
                {
                    // 如果存在，则先删除
                    File.Delete(shortcutPath);
                }

                if (!Directory.Exists(Path.GetDirectoryName(shortcutPath)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(shortcutPath));
                }
                WshShell shell = new WshShellClass();
                IWshRuntimeLibrary.IWshShortcut shortcut = (IWshRuntimeLibrary.IWshShortcut)shell.CreateShortcut(shortcutPath);
                shortcut.TargetPath = targetPath;                           //指向的目标路径
                shortcut.WorkingDirectory = workingDirectory;               //工作目录
                shortcut.WindowStyle = windowStyle;                         //目标应用程序的窗口状态分为普通、最大化、最小化 [1,3,7]
                shortcut.Description = description;                         //描述
                shortcut.IconLocation = iconLocation;                       //快捷方式的图标 
                shortcut.Save();
				return true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
				return false;
            }
		}

		/// <summary>
		/// Both startup-link locations are cleared first, so after this call only the current
		/// user's Startup link remains.
		/// </summary>
		private void SetAutoUpdateAutoStart()
		{
			this.RemoveStartupAutoUpdate();
			string targetPath = new FileInfo(Path.Combine(Application.StartupPath, @"..\AutoUpdate\UFIDA.Retail.AutoUpdate.exe")).FullName;                             // 自动升级
			string workingDirectory = Path.GetDirectoryName(targetPath);//工作目录
			int windowStyle = 1;
			string description = "星河U8+连锁零售管理系统自动升级服务";
			string iconLocation = targetPath + ", 0";
			string shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Startup), "门店自动升级服务.lnk");
			this.CreateShortcut(shortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);
		}

		private void RemoveStartupAutoUpdate()
		{
			string shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Startup), "门店自动升级服务.lnk");
			this.RemoveFile(shortcutPath);
			shortcutPath = Path.Combine(new DirectoryInfo(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)).Parent.FullName,
                @"「开始」菜单\程序\启动\门店自动升级服务.lnk"); 
			this.RemoveFile(shortcutPath);
		}

		/// <summary>
		/// A missing file is a no-op; deletion errors are logged, not thrown.
		/// </summary>
		private void RemoveFile(string filePath)
		{
            if (File.Exists(filePath))
            {
                try
                {
                    File.Delete(filePath);
                }
                catch (Exception ex)
                {
                    Logger.WriteLine(ex.Message);
                }
            }
		}

		private void RegisterOcx()
		{
			// Both control files are expected in the executable's folder, under names taken from
			// ApplicationConstraints.
			string printControlFilePath = Path.Combine(Application.StartupPath, ApplicationConstraints.PrintControlFileName);
			string posPrintControlFilePath = Path.Combine(Application.StartupPath, ApplicationConstraints.POSPrintControlFileName);

			try
			{
				ProcessStartInfo registerStart = new ProcessStartInfo();
				registerStart.WorkingDirectory = Environment.SystemDirectory;
				registerStart.FileName = "regsvr32.exe";
				// /s runs regsvr32 silently, with no success or failure dialog.
				registerStart.Arguments = string.Format("\"{0}\" /s", printControlFilePath);
				registerStart.CreateNoWindow = true;
				// Process.Start does not wait, so the two registrations may overlap and their exit
				// codes are not checked. The same start info is reused with only Arguments
				// changed.
				Process.Start(registerStart);
				registerStart.Arguments = string.Format("\"{0}\" /s", posPrintControlFilePath);
				Process.Start(registerStart);
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
			}
		}

        private void btnNext_Click(object sender, EventArgs e)
        {
            // The current page must accept its input before the step advances; on failure the user
            // stays on this page.
            bool configuredOK = this.CurrentWizzardItem.Configure();
            if (!configuredOK)
            {
                return;
            }
            this.currentStep++;
            this.BindWizzardPage();
        }

        private void btnBack_Click(object sender, EventArgs e)
        {
            if (this.currentStep == 0)
            {
                return;
            }

           // Going back also requires valid input, so the user cannot leave a page with invalid
           // data in either direction.
           bool configuredOK = this.CurrentWizzardItem.Configure();
            if (!configuredOK)
            {
                return;
            }
            this.currentStep--;
            this.BindWizzardPage();
        }

        private void btnReset_Click(object sender, EventArgs e)
        {
            // Only the visible page is reset; other pages and the saved settings are untouched.
            this.CurrentWizzardItem.Reset();
        }

        /// <summary>
        /// Called after InitializeComponent, so these resource strings replace the designer's
        /// literal texts.
        /// </summary>
        private void ApplyUIText()
        {
            this.btnCancel.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FrmConfigurationWizzard_btnCancel_Text;
            this.btnFinish.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FrmConfigurationWizzard_btnFinish_Text;
            this.btnNext.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FrmConfigurationWizzard_btnNext_Text;
            this.btnBack.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FrmConfigurationWizzard_btnBack_Text;
            this.btnReset.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FrmConfigurationWizzard_btnReset_Text;
            this.labelHelp.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FrmConfigurationWizzard_labelHelp_Text;
            this.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FrmConfigurationWizzard_Text;
        }

        private void FrmConfigurationWizzard_Load(object sender, EventArgs e)
        {
            // Only an exact "en-US" setting swaps the left-panel background; any other value keeps
            // the designer image.
            if (SysPara.GetString("UICultureName") == "en-US")
            {
                System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmConfigurationWizzard));
                this.flowLayoutPanelLeft.BackgroundImage = Resources.Left;
            }
        }
	}
}
