/*
 * Hosts the retail client's main shell, a form that builds a business menu tree from database rows
 * passed through an XSLT file. Each menu entry opens as a tab, a modal dialog, a single-instance
 * window or a data-exchange page, created by reflection from the entry's assembly and type names.
 * The constructor lays out the controls, then InitializeSystem builds the docked menu, the portal
 * tab and the status bar. Closing and restarting both go through ExitSystem, which lets every open
 * data window veto before the docking layout and logout time are saved. Dispose shrinks the local
 * database log and may take an exit backup, guarded by the isRestart and isReLogin flags. In
 * touch-panel mode several handlers keep an on-screen keyboard placed against the window's lower
 * edge, and a second screen can show a dual view fed through DisplayDoubleScreen.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;
using Crownwood.DotNetMagic.Common;
using Crownwood.DotNetMagic.Controls;
using Crownwood.DotNetMagic.Docking;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Configuration;
using UFIDA.Retail.DataExchange.Tools;
using UFIDA.Retail.DualView;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Management;
using UFIDA.Retail.NPos;
using UFIDA.Retail.Portal;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Utility;
using UFIDA.U8.Portal.Controls;
using UFIDA.U8.Portal.Controls.StyleForms;
using UFIDA.U8.Portal.Controls.StyleToolStrips;
using AppContext = UFIDA.Retail.Common.AppContext;
using Application = System.Windows.Forms.Application;
using Color = System.Drawing.Color;
using Process = System.Diagnostics.Process;
using TabControl = Crownwood.DotNetMagic.Controls.TabControl;
using TabPage = Crownwood.DotNetMagic.Controls.TabPage;

namespace UFIDA.Retail.ControlPanel
{
	/// <summary>
	/// Implements IMainWindow for the screens it hosts, which call back through it to open or close
	/// tabs, run menus by name, print, restart and set status text. All tab lookups go by exact
	/// title text and return the first match, so two pages with the same title behave as one for
	/// these methods.
	/// </summary>
	public class MainWindow : SkinForm, IMainWindow
	{
		/// <summary>
		/// Signature used to marshal a dual-view refresh onto the UI thread through Control.Invoke.
		/// </summary>
		private delegate void DisplayDelegate(object hashTable);

		/// <summary>
		/// Windows opened as UITypes.Normal, keyed by the form's type name, so at most one window
		/// of each type is open at a time; normalForm_Closed removes the entry when the window
		/// closes.
		/// </summary>
		private readonly Hashtable htUniqueWindow = new Hashtable();

		/// <summary>
		/// Status-bar helper instance; only the clock tick calls it directly, while the other
		/// status calls go through StatusBarManager's static members.
		/// </summary>
		private StatusBarManager _statusmgmt;

		private ToolStripMenuItem aboutToolStripMenuItem;

		/// <summary>
		/// Path of the docking-layout XML, set in InitDockingWindows and reused by ExitSystem to
		/// save the layout back to the same file.
		/// </summary>
		private string businessMenuStyleFilePath;

		private TreeControl businessMenuTreeControl;

		private ToolStripMenuItem bussinessMenuToolStripMenuItem;

		private IContainer components;

		private ToolStripMenuItem databaseBackupToolStripMenuItem;

		private ToolStripMenuItem databaseMaintainToolStripMenuItem;

		private ToolStripMenuItem databaseRestoreToolStripMenuItem;

		private ToolStripMenuItem databaseToolsToolStripMenuItem;

		private DockingManager dockingManager;

		private ToolStripMenuItem exitToolStripMenuItem;

		private IntPtr handle;

		private ToolStripMenuItem helpContentToolStripMenuItem;

		private ToolStripMenuItem helpToolStripMenuItem;

		private ToolStripMenuItem helpWebToolStripMenuItem;

		private ImageList imageListBussinessMenu;

		private ImageList imageListSystemMenu;

		private ImageList imglstStatus;

		private StandardToolStrip mainMenuStrip;

		private TabControl mainTabControl;

		private StandardToolStrip mainToolStrip;

		private ToolStripMenuItem menuItemReHotfix;

		private ToolStripButton optionToolStripButton;

		private ToolStripMenuItem optionToolStripMenuItem;

		private ToolStripMenuItem reLoginToolStripMenuItem;

		private ToolStripMenuItem resetLayoutToolStripMenuItem;

		private System.ComponentModel.ComponentResourceManager resources;

		private StyleToolStripStatusLabel sbp_DateTime;

		private StyleToolStripStatusLabel sbp_Keybord;

		private StyleToolStripStatusLabel sbp_Operator;

		private StyleToolStripStatusLabel sbp_Rights;

		private StyleToolStripStatusLabel sbp_Squad;

		private StyleToolStripStatusLabel sbp_Status;

		private ToolStripMenuItem showImageAndTextToolStripMenuItem;

		private ToolStripMenuItem showImageToolStripMenuItem;

		private ToolStripMenuItem showTextToolStripMenuItem;

		private StyleStatusStrip statusBarMain;

		private ToolStripMenuItem statusBarToolStripMenuItem;

		private ToolStripMenuItem systemToolStripMenuItem;

		private Timer timerAutoBackup;

		private Timer tmr_Clock;

		private ToolStripMenuItem toolBarToolStripMenuItem;

		private ToolStripButton toolStripButton1;

		private ToolStripButton toolStripButtonHelp;

		private ContextMenuStrip toolStripContextMenuStrip;

		private ToolStripLabel toolStripLabel1;

		private ToolStripLabel toolStripLabel2;

		private ToolStripLabel toolStripLabel3;

		private ToolStripSeparator toolStripSeparator1;

		private ToolStripSeparator toolStripSeparator2;

		private ToolStripSeparator toolStripSeparator3;

		private ToolStripSeparator toolStripSeparator4;

		private ToolStripStatusLabel toolStripStatusLabel1;

		private ToolStripStatusLabel toolStripStatusLabel2;

		private ToolStripStatusLabel toolStripStatusLabel3;

		private ToolStripMenuItem toolsToolStripMenuItem;

		private ToolStripMenuItem viewToolStripMenuItem;

		private WebBrowser webBrowserForICC;

		/// <summary>
		/// Activated and Deactivate handler lists read from the most recently opened voucher or
		/// list form; each OpenVoucherPage call replaces both, and the main window replays them
		/// when its own activation changes.
		/// </summary>
		private Delegate[] ActivatedDelegate;

		private Delegate[] DeactivateDelegate;

		private FormDualView dualViewForm;

		/// <summary>
		/// True only while ReLogin runs Restart; Dispose reads it to apply the re-login backup
		/// rule.
		/// </summary>
		private bool isReLogin;

		/// <summary>
		/// True only around the Dispose call in Restart, which switches off the plain exit-backup
		/// rule during a restart.
		/// </summary>
		private bool isRestart;

		/// <summary>
		/// When false, Restart returns at once; screens change it through CanRestart.
		/// </summary>
		private bool _canRestart = true;

		/// <summary>
		/// Read once when the type is first used; help requests do nothing when this file does not
		/// exist.
		/// </summary>
		private static readonly string Help_Path = AppConfig.Instance.HelpPath;

		private Crownwood.DotNetMagic.Common.VisualStyle visualStyle = (Crownwood.DotNetMagic.Common.VisualStyle)3;

		/// <summary>
		/// The order of calls matters: ApplyUIText must follow InitializeComponent because it
		/// overwrites the designer texts, and SetMainMenuStatus must follow InitializeSystem
		/// because it reads the docking content created there. AppContext.MainWindow is set only
		/// after both, so the published window already has its menu and portal tab.
		/// </summary>
		public MainWindow()
		{
			visualStyle = (Crownwood.DotNetMagic.Common.VisualStyle)3;
			InitializeComponent();
			ApplyUIText();
			this.BackColor = UFIDA.Retail.Components.Style.Instance.MainFormColor;
			mainTabControl.BackColor = UFIDA.Retail.Components.Style.Instance.MainFormColor;
			DropDownBox = false;
			IsShowText = true;
			mainTabControl.ShowExtend = true;
			mainTabControl.ShowDropSelect = true;
			InitializeSystem();
			SetMainMenuStatus();
			AppContext.MainWindow = this;
			if (SysPara.GetBoolean("IsTouchPanel"))
			{
				handle = Handle;
				Application.ThreadExit += Application_ThreadExit;
			}
			// For the English UI culture the title logo set by the designer is replaced.
			if (SysPara.GetString("UICultureName") == "en-US")
			{
				TitleImage = Properties.Resources.logoEn;
			}
		}

		/// <summary>
		/// Non-administrators lose the options, database tools and patch commands; database tools
		/// are also disabled whenever the database is not local, whatever the role. The view menu's
		/// check mark is taken from the docked menu's current visibility, which a loaded layout
		/// file may already have changed.
		/// </summary>
		private void SetMainMenuStatus()
		{
			if (!SysPara.IsAdministrator())
			{
				optionToolStripMenuItem.Enabled = false;
				optionToolStripButton.Enabled = false;
				databaseToolsToolStripMenuItem.Enabled = false;
				menuItemReHotfix.Enabled = false;
			}
			if (!SysPara.IsLocalDatabase())
			{
				databaseToolsToolStripMenuItem.Enabled = false;
			}
			bussinessMenuToolStripMenuItem.Checked = dockingManager.Contents[UFIDA_Retail_ControlPanel.RES_STR_INFO_0056].Visible;
		}

		/// <summary>
		/// Runs the log shrink and the exit backup before releasing components, so both happen on
		/// every Dispose of the main window, including the one made by Restart.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			ShrinkDatabaseLog();
			// && binds tighter than ||. A backup runs when exit backup is on, the database is
			// local and this is not a restart. It also runs when re-login backup is on during a
			// re-login against a local database. During a restart only the second arm can trigger.
			if (SysPara.GetBoolean("ExitStoreAutoBackupDB") && SysPara.IsLocalDatabase() && !isRestart
				|| isReLogin && SysPara.GetBoolean("ReLoginAutoBackupDB") && SysPara.IsLocalDatabase())
			{
				// A failed backup is only logged, so disposal always continues.
				try
				{
					DatabaseBackupManager backupManager = new DatabaseBackupManager();
					backupManager.BackupDatabaseForExit();
				}
				catch (Exception ex)
				{
					Logger.WriteLine(ex.Message);
					Logger.WriteLine(ex.Source);
				}
			}
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Works only for a local database that is not an online store. The server version string
		/// picks the command set, and identifiers are bracketed with any ']' doubled, so a database
		/// named a]b is written [a]]b]. Errors are logged and never reach the caller, which matters
		/// because this runs both inside Dispose and on a background worker.
		/// </summary>
		private static void ShrinkDatabaseLog()
		{
			if (!SysPara.IsLocalDatabase() || SysPara.IsOnlineStore())
			{
				return;
			}
			try
			{
				DataTable versionTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "select @@version");
				if (versionTable == null || versionTable.Rows.Count <= 0)
				{
					return;
				}
				string version = Tools.GetStringColumnValue(versionTable.Rows[0][0]);
				string databaseName = (SysPara.DataBaseName ?? string.Empty).Replace("]", "]]");
				// For a version string naming SQL Server 2008 or 2012, the log file's logical name
				// is read from sys.database_files (type 1 is the log). The database is switched to
				// simple recovery, the log is shrunk toward 1 MB, and full recovery is set back.
				// If no log row is found, nothing runs.
				if (version.Contains("Microsoft SQL Server 2008") || version.Contains("Microsoft SQL Server 2012"))
				{
					DataTable fileTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT name FROM sys.database_files WHERE type=1");
					if (fileTable != null && fileTable.Rows.Count > 0)
					{
						string logFileName = (Tools.GetStringColumnValue(fileTable.Rows[0][0]) ?? string.Empty).Replace("]", "]]");
						string sql = string.Format("ALTER DATABASE [{0}] SET RECOVERY SIMPLE;DBCC SHRINKFILE ([{1}], 1);ALTER DATABASE [{0}] SET RECOVERY FULL;", databaseName, logFileName);
						SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
					}
				}
				else
				{
					string sql = string.Format("BACKUP LOG [{0}] WITH NO_LOG DUMP TRANSACTION [{0}] WITH NO_LOG DBCC SHRINKFILE(2)", databaseName);
					SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLine(string.Format(UFIDA_Retail_ControlPanel.RES_STR_INFO_0028, ex.Message, ex.StackTrace));
			}
		}

		/// <summary>
		/// Designer layout: creates the menus, tool strip, status bar, tab control, timers and the
		/// small browser, and wires every event handler used below. The texts set here are replaced
		/// by ApplyUIText, and the about item's text is replaced again in SetWindowStatus. The
		/// clock timer ticks every 1000 ms and the backup timer every 59999 ms, just under a
		/// minute.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainWindow));
			this.statusBarMain = new UFIDA.U8.Portal.Controls.StyleStatusStrip();
			this.sbp_Status = new UFIDA.U8.Portal.Controls.StyleToolStripStatusLabel();
			this.sbp_Keybord = new UFIDA.U8.Portal.Controls.StyleToolStripStatusLabel();
			this.sbp_Operator = new UFIDA.U8.Portal.Controls.StyleToolStripStatusLabel();
			this.toolStripStatusLabel1 = new System.Windows.Forms.ToolStripStatusLabel();
			this.sbp_DateTime = new UFIDA.U8.Portal.Controls.StyleToolStripStatusLabel();
			this.toolStripStatusLabel2 = new System.Windows.Forms.ToolStripStatusLabel();
			this.toolStripStatusLabel3 = new System.Windows.Forms.ToolStripStatusLabel();
			this.sbp_Squad = new UFIDA.U8.Portal.Controls.StyleToolStripStatusLabel();
			this.sbp_Rights = new UFIDA.U8.Portal.Controls.StyleToolStripStatusLabel();
			this.tmr_Clock = new System.Windows.Forms.Timer(this.components);
			this.imglstStatus = new System.Windows.Forms.ImageList(this.components);
			this.imageListSystemMenu = new System.Windows.Forms.ImageList(this.components);
			this.mainTabControl = new Crownwood.DotNetMagic.Controls.TabControl();
			this.mainToolStrip = new UFIDA.U8.Portal.Controls.StyleToolStrips.StandardToolStrip();
			this.toolStripContextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.showImageToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.showTextToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.showImageAndTextToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.optionToolStripButton = new System.Windows.Forms.ToolStripButton();
			this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
			this.toolStripButtonHelp = new System.Windows.Forms.ToolStripButton();
			this.toolStripButton1 = new System.Windows.Forms.ToolStripButton();
			this.imageListBussinessMenu = new System.Windows.Forms.ImageList(this.components);
			this.mainMenuStrip = new UFIDA.U8.Portal.Controls.StyleToolStrips.StandardToolStrip();
			this.systemToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.reLoginToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.exitToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripLabel3 = new System.Windows.Forms.ToolStripLabel();
			this.viewToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolBarToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.statusBarToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.bussinessMenuToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator4 = new System.Windows.Forms.ToolStripSeparator();
			this.resetLayoutToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripLabel2 = new System.Windows.Forms.ToolStripLabel();
			this.toolsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.databaseToolsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.databaseBackupToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.databaseRestoreToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.databaseMaintainToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
			this.menuItemReHotfix = new System.Windows.Forms.ToolStripMenuItem();
			this.optionToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripLabel1 = new System.Windows.Forms.ToolStripLabel();
			this.helpToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.helpContentToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.helpWebToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
			this.aboutToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.timerAutoBackup = new System.Windows.Forms.Timer(this.components);
			this.webBrowserForICC = new System.Windows.Forms.WebBrowser();
			this.statusBarMain.SuspendLayout();
			this.mainToolStrip.SuspendLayout();
			this.toolStripContextMenuStrip.SuspendLayout();
			this.mainMenuStrip.SuspendLayout();
			this.SuspendLayout();
			// 
			// statusBarMain
			// 
			this.statusBarMain.AutoSize = false;
			this.statusBarMain.ImeMode = System.Windows.Forms.ImeMode.NoControl;
			this.statusBarMain.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.sbp_Status,
			this.sbp_Keybord,
			this.toolStripStatusLabel3,
			this.sbp_Operator,
			this.toolStripStatusLabel1,
			this.sbp_DateTime,
			this.toolStripStatusLabel2,
			this.sbp_Squad,
			this.sbp_Rights});
			this.statusBarMain.Location = new System.Drawing.Point(3, 307);
			this.statusBarMain.Name = "statusBarMain";
			this.statusBarMain.ShowItemToolTips = true;
			this.statusBarMain.Size = new System.Drawing.Size(514, 27);
			this.statusBarMain.SizingGrip = false;
			this.statusBarMain.TabIndex = 0;
			this.statusBarMain.MouseEnter += new System.EventHandler(this.sb_Sys_MouseEnter);
			this.statusBarMain.Click += new System.EventHandler(this.statusBarMain_Click);
			// 
			// sbp_Status
			// 
			this.sbp_Status.BackColor = System.Drawing.Color.Transparent;
			this.sbp_Status.ForeColor = System.Drawing.Color.White;
			this.sbp_Status.Name = "sbp_Status";
			this.sbp_Status.Size = new System.Drawing.Size(35, 22);
			this.sbp_Status.Text = "状态:";
			this.sbp_Status.Visible = false;
			// 
			// sbp_Keybord
			// 
			this.sbp_Keybord.BackColor = System.Drawing.Color.Transparent;
			this.sbp_Keybord.ForeColor = System.Drawing.Color.White;
			this.sbp_Keybord.Name = "sbp_Keybord";
			this.sbp_Keybord.Size = new System.Drawing.Size(137, 22);
			this.sbp_Keybord.Text = "显示虚拟键盘占位的字符";
			this.sbp_Keybord.Click += new System.EventHandler(this.sbp_Keybord_Click);
			// 
			// toolStripStatusLabel3
			// 
			this.toolStripStatusLabel3.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.toolStripStatusLabel3.Image = Properties.Resources.fgFooter;
			this.toolStripStatusLabel3.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
			this.toolStripStatusLabel3.Margin = new System.Windows.Forms.Padding(8, 0, 8, 0);
			this.toolStripStatusLabel3.Name = "toolStripStatusLabel3";
			this.toolStripStatusLabel3.Size = new System.Drawing.Size(2, 27);
			// 
			// sbp_Operator
			// 
			this.sbp_Operator.BackColor = System.Drawing.Color.Transparent;
			this.sbp_Operator.ForeColor = System.Drawing.Color.White;
			this.sbp_Operator.Image = Properties.Resources.iconUserm;
			this.sbp_Operator.Name = "sbp_Operator";
			this.sbp_Operator.Size = new System.Drawing.Size(63, 22);
			this.sbp_Operator.Text = "操作员:";
			// 
			// toolStripStatusLabel1
			// 
			this.toolStripStatusLabel1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.toolStripStatusLabel1.Image = Properties.Resources.fgFooter;
			this.toolStripStatusLabel1.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
			this.toolStripStatusLabel1.Margin = new System.Windows.Forms.Padding(8, 0, 8, 0);
			this.toolStripStatusLabel1.Name = "toolStripStatusLabel1";
			this.toolStripStatusLabel1.Size = new System.Drawing.Size(2, 27);
			// 
			// sbp_DateTime
			// 
			this.sbp_DateTime.BackColor = System.Drawing.Color.Transparent;
			this.sbp_DateTime.ForeColor = System.Drawing.Color.White;
			this.sbp_DateTime.Name = "sbp_DateTime";
			this.sbp_DateTime.Size = new System.Drawing.Size(0, 22);
			// 
			// toolStripStatusLabel2
			// 
			this.toolStripStatusLabel2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.toolStripStatusLabel2.Image = Properties.Resources.fgFooter;
			this.toolStripStatusLabel2.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
			this.toolStripStatusLabel2.Margin = new System.Windows.Forms.Padding(8, 0, 8, 0);
			this.toolStripStatusLabel2.Name = "toolStripStatusLabel2";
			this.toolStripStatusLabel2.Size = new System.Drawing.Size(2, 27);
			// 
			// sbp_Squad
			// 
			this.sbp_Squad.BackColor = System.Drawing.Color.Transparent;
			this.sbp_Squad.ForeColor = System.Drawing.Color.White;
			this.sbp_Squad.Name = "sbp_Squad";
			this.sbp_Squad.Size = new System.Drawing.Size(35, 22);
			this.sbp_Squad.Text = "班次:";
			// 
			// sbp_Rights
			// 
			this.sbp_Rights.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
			this.sbp_Rights.BackColor = System.Drawing.Color.Transparent;
			this.sbp_Rights.ForeColor = System.Drawing.Color.White;
			this.sbp_Rights.Name = "sbp_Rights";
			this.sbp_Rights.Size = new System.Drawing.Size(228, 22);
			this.sbp_Rights.Spring = true;
			this.sbp_Rights.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// tmr_Clock
			// 
			this.tmr_Clock.Interval = 1000;
			this.tmr_Clock.Tick += new System.EventHandler(this.tmr_Clock_Tick);
			// 
			// imglstStatus
			// 
			this.imglstStatus.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imglstStatus.ImageStream")));
			this.imglstStatus.TransparentColor = System.Drawing.Color.Transparent;
			this.imglstStatus.Images.SetKeyName(0, "");
			this.imglstStatus.Images.SetKeyName(1, "");
			this.imglstStatus.Images.SetKeyName(2, "");
			// 
			// imageListSystemMenu
			// 
			this.imageListSystemMenu.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageListSystemMenu.ImageStream")));
			this.imageListSystemMenu.TransparentColor = System.Drawing.Color.Transparent;
			this.imageListSystemMenu.Images.SetKeyName(0, "Biz.ico");
			// 
			// mainTabControl
			// 
			this.mainTabControl.Customize = false;
			this.mainTabControl.Dock = System.Windows.Forms.DockStyle.Fill;
			this.mainTabControl.HotTextColor = System.Drawing.Color.FromArgb(255, 255, 255);
			this.mainTabControl.Location = new System.Drawing.Point(3, 79);
			this.mainTabControl.Name = "mainTabControl";
			this.mainTabControl.OfficeDockSides = false;
			this.mainTabControl.PositionTop = true;
			this.mainTabControl.ShowArrows = true;
			this.mainTabControl.ShowClose = true;
			this.mainTabControl.ShowCloseButton = true;
			this.mainTabControl.ShowTabPageClose = false;
			this.mainTabControl.Size = new System.Drawing.Size(514, 228);
			this.mainTabControl.Style = (Crownwood.DotNetMagic.Common.VisualStyle)3;
			this.mainTabControl.TabIndex = 11;
			this.mainTabControl.TextTips = true;
			this.mainTabControl.ClosePressed += new System.EventHandler(this.mainTabControl_ClosePressed);
			// 
			// mainToolStrip
			// 
			this.mainToolStrip.AutoSize = false;
			this.mainToolStrip.ContextMenuStrip = this.toolStripContextMenuStrip;
			this.mainToolStrip.ForeColor = System.Drawing.Color.FromArgb(77, 77, 77);
			this.mainToolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
			this.mainToolStrip.IsMenuToolStrip = true;
			this.mainToolStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.optionToolStripButton,
			this.toolStripSeparator1,
			this.toolStripButtonHelp,
			this.toolStripButton1});
			this.mainToolStrip.Location = new System.Drawing.Point(3, 54);
			this.mainToolStrip.MinimumSize = new System.Drawing.Size(20, 20);
			this.mainToolStrip.Name = "mainToolStrip";
			this.mainToolStrip.Padding = new System.Windows.Forms.Padding(3, 0, 3, 0);
			this.mainToolStrip.ShowItemToolTips = false;
			this.mainToolStrip.Size = new System.Drawing.Size(514, 25);
			this.mainToolStrip.TabIndex = 12;
			this.mainToolStrip.Text = "mainToolStrip";
			this.mainToolStrip.TransBackground = false;
			// 
			// toolStripContextMenuStrip
			// 
			this.toolStripContextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.showImageToolStripMenuItem,
			this.showTextToolStripMenuItem,
			this.showImageAndTextToolStripMenuItem});
			this.toolStripContextMenuStrip.Name = "toolStripContextMenuStrip";
			this.toolStripContextMenuStrip.Size = new System.Drawing.Size(173, 70);
			// 
			// showImageToolStripMenuItem
			// 
			this.showImageToolStripMenuItem.Name = "showImageToolStripMenuItem";
			this.showImageToolStripMenuItem.Size = new System.Drawing.Size(172, 22);
			this.showImageToolStripMenuItem.Text = "只显示图像(&I)";
			this.showImageToolStripMenuItem.Click += new System.EventHandler(this.showImageToolStripMenuItem_Click);
			// 
			// showTextToolStripMenuItem
			// 
			this.showTextToolStripMenuItem.Name = "showTextToolStripMenuItem";
			this.showTextToolStripMenuItem.Size = new System.Drawing.Size(172, 22);
			this.showTextToolStripMenuItem.Text = "只显示文本(&T)";
			this.showTextToolStripMenuItem.Click += new System.EventHandler(this.showTextToolStripMenuItem_Click);
			// 
			// showImageAndTextToolStripMenuItem
			// 
			this.showImageAndTextToolStripMenuItem.Checked = true;
			this.showImageAndTextToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
			this.showImageAndTextToolStripMenuItem.Name = "showImageAndTextToolStripMenuItem";
			this.showImageAndTextToolStripMenuItem.Size = new System.Drawing.Size(172, 22);
			this.showImageAndTextToolStripMenuItem.Text = "显示图像和文本(A)";
			this.showImageAndTextToolStripMenuItem.Click += new System.EventHandler(this.showImageAndTextToolStripMenuItem_Click);
			// 
			// optionToolStripButton
			// 
			this.optionToolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("optionToolStripButton.Image")));
			this.optionToolStripButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.optionToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.optionToolStripButton.Margin = new System.Windows.Forms.Padding(5, 0, 5, 0);
			this.optionToolStripButton.Name = "optionToolStripButton";
			this.optionToolStripButton.Size = new System.Drawing.Size(53, 26);
			this.optionToolStripButton.Text = "选项";
			this.optionToolStripButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.optionToolStripButton.Click += new System.EventHandler(this.optionToolStripButton_Click);
			// 
			// toolStripSeparator1
			// 
			this.toolStripSeparator1.Name = "toolStripSeparator1";
			this.toolStripSeparator1.Size = new System.Drawing.Size(6, 25);
			// 
			// toolStripButtonHelp
			// 
			this.toolStripButtonHelp.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonHelp.Image")));
			this.toolStripButtonHelp.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.toolStripButtonHelp.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.toolStripButtonHelp.Margin = new System.Windows.Forms.Padding(5, 0, 5, 0);
			this.toolStripButtonHelp.Name = "toolStripButtonHelp";
			this.toolStripButtonHelp.Size = new System.Drawing.Size(53, 26);
			this.toolStripButtonHelp.Text = "帮助";
			this.toolStripButtonHelp.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.toolStripButtonHelp.Click += new System.EventHandler(this.toolStripButtonHelp_Click);
			// 
			// toolStripButton1
			// 
			this.toolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.toolStripButton1.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButton1.Image")));
			this.toolStripButton1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.toolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.toolStripButton1.Margin = new System.Windows.Forms.Padding(5, 0, 5, 0);
			this.toolStripButton1.Name = "toolStripButton1";
			this.toolStripButton1.Size = new System.Drawing.Size(125, 26);
			this.toolStripButton1.Text = "toolStripButton1";
			this.toolStripButton1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.toolStripButton1.Visible = false;
			this.toolStripButton1.Click += new System.EventHandler(this.toolStripButton1_Click);
			// 
			// imageListBussinessMenu
			// 
			this.imageListBussinessMenu.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageListBussinessMenu.ImageStream")));
			this.imageListBussinessMenu.TransparentColor = System.Drawing.Color.Transparent;
			this.imageListBussinessMenu.Images.SetKeyName(0, "iconTree.png");
			this.imageListBussinessMenu.Images.SetKeyName(1, "iconTree_hi.png");
			this.imageListBussinessMenu.Images.SetKeyName(2, "treeIco_folder1.png");
			this.imageListBussinessMenu.Images.SetKeyName(3, "treeIco_folder2.png");
			this.imageListBussinessMenu.Images.SetKeyName(4, "treeIco_arrow.png");
			this.imageListBussinessMenu.Images.SetKeyName(5, "Root.ico");
			this.imageListBussinessMenu.Images.SetKeyName(6, "Folder.ico");
			this.imageListBussinessMenu.Images.SetKeyName(7, "SelectedFolder.ico");
			this.imageListBussinessMenu.Images.SetKeyName(8, "Leaf.ico");
			this.imageListBussinessMenu.Images.SetKeyName(9, "SelectedLeaf.ico");
			// 
			// mainMenuStrip
			// 
			this.mainMenuStrip.AutoSize = false;
			this.mainMenuStrip.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
			this.mainMenuStrip.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
			this.mainMenuStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
			this.mainMenuStrip.IsMenuToolStrip = false;
			this.mainMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.systemToolStripMenuItem,
			this.toolStripLabel3,
			this.viewToolStripMenuItem,
			this.toolStripLabel2,
			this.toolsToolStripMenuItem,
			this.toolStripLabel1,
			this.helpToolStripMenuItem});
			this.mainMenuStrip.ItemPadding = new System.Windows.Forms.Padding(0, 0, 0, 0);
			this.mainMenuStrip.Location = new System.Drawing.Point(3, 24);
			this.mainMenuStrip.MinimumSize = new System.Drawing.Size(20, 20);
			this.mainMenuStrip.Name = "mainMenuStrip";
			this.mainMenuStrip.Padding = new System.Windows.Forms.Padding(3, 0, 3, 0);
			this.mainMenuStrip.ShowItemToolTips = false;
			this.mainMenuStrip.Size = new System.Drawing.Size(514, 30);
			this.mainMenuStrip.TabIndex = 4;
			this.mainMenuStrip.Text = "mainMenuStrip";
			this.mainMenuStrip.TransBackground = false;
			// 
			// systemToolStripMenuItem
			// 
			this.systemToolStripMenuItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
			this.systemToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.reLoginToolStripMenuItem,
			this.exitToolStripMenuItem});
			this.systemToolStripMenuItem.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
			this.systemToolStripMenuItem.ForeColor = System.Drawing.Color.White;
			this.systemToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.systemToolStripMenuItem.Margin = new System.Windows.Forms.Padding(5, 0, 5, 0);
			this.systemToolStripMenuItem.Name = "systemToolStripMenuItem";
			this.systemToolStripMenuItem.Size = new System.Drawing.Size(90, 26);
			this.systemToolStripMenuItem.Text = "系统(&S)";
			this.systemToolStripMenuItem.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// reLoginToolStripMenuItem
			// 
			this.reLoginToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("reLoginToolStripMenuItem.Image")));
			this.reLoginToolStripMenuItem.Name = "reLoginToolStripMenuItem";
			this.reLoginToolStripMenuItem.Size = new System.Drawing.Size(136, 22);
			this.reLoginToolStripMenuItem.Text = "重新登录(&R)";
			this.reLoginToolStripMenuItem.Click += new System.EventHandler(this.reLoginToolStripMenuItem_Click);
			// 
			// exitToolStripMenuItem
			// 
			this.exitToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("exitToolStripMenuItem.Image")));
			this.exitToolStripMenuItem.Name = "exitToolStripMenuItem";
			this.exitToolStripMenuItem.Size = new System.Drawing.Size(136, 22);
			this.exitToolStripMenuItem.Text = "退出(&X)";
			this.exitToolStripMenuItem.Click += new System.EventHandler(this.exitToolStripMenuItem_Click);
			// 
			// toolStripLabel3
			// 
			this.toolStripLabel3.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.toolStripLabel3.Image = Properties.Resources.fgFooter;
			this.toolStripLabel3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.toolStripLabel3.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
			this.toolStripLabel3.Margin = new System.Windows.Forms.Padding(5, 0, 5, 0);
			this.toolStripLabel3.Name = "toolStripLabel3";
			this.toolStripLabel3.Size = new System.Drawing.Size(10, 26);
			this.toolStripLabel3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.toolStripLabel3.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay;
			// 
			// viewToolStripMenuItem
			// 
			this.viewToolStripMenuItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
			this.viewToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.toolBarToolStripMenuItem,
			this.statusBarToolStripMenuItem,
			this.bussinessMenuToolStripMenuItem,
			this.toolStripSeparator4,
			this.resetLayoutToolStripMenuItem});
			this.viewToolStripMenuItem.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
			this.viewToolStripMenuItem.ForeColor = System.Drawing.Color.White;
			this.viewToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.viewToolStripMenuItem.Margin = new System.Windows.Forms.Padding(5, 0, 5, 0);
			this.viewToolStripMenuItem.Name = "viewToolStripMenuItem";
			this.viewToolStripMenuItem.Size = new System.Drawing.Size(90, 26);
			this.viewToolStripMenuItem.Text = "视图(&V)";
			this.viewToolStripMenuItem.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.viewToolStripMenuItem.DropDownOpening += new System.EventHandler(this.viewToolStripMenuItem_DropDownOpening);
			// 
			// toolBarToolStripMenuItem
			// 
			this.toolBarToolStripMenuItem.Checked = true;
			this.toolBarToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
			this.toolBarToolStripMenuItem.Name = "toolBarToolStripMenuItem";
			this.toolBarToolStripMenuItem.Size = new System.Drawing.Size(136, 22);
			this.toolBarToolStripMenuItem.Text = "工具栏(&T)";
			this.toolBarToolStripMenuItem.Click += new System.EventHandler(this.toolBarToolStripMenuItem_Click);
			// 
			// statusBarToolStripMenuItem
			// 
			this.statusBarToolStripMenuItem.Checked = true;
			this.statusBarToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
			this.statusBarToolStripMenuItem.Name = "statusBarToolStripMenuItem";
			this.statusBarToolStripMenuItem.Size = new System.Drawing.Size(136, 22);
			this.statusBarToolStripMenuItem.Text = "状态栏(&S)";
			this.statusBarToolStripMenuItem.Click += new System.EventHandler(this.statusBarToolStripMenuItem_Click);
			// 
			// bussinessMenuToolStripMenuItem
			// 
			this.bussinessMenuToolStripMenuItem.Checked = true;
			this.bussinessMenuToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
			this.bussinessMenuToolStripMenuItem.Name = "bussinessMenuToolStripMenuItem";
			this.bussinessMenuToolStripMenuItem.Size = new System.Drawing.Size(136, 22);
			this.bussinessMenuToolStripMenuItem.Text = "业务菜单(&B)";
			this.bussinessMenuToolStripMenuItem.Click += new System.EventHandler(this.bussinessMenuToolStripMenuItem_Click);
			// 
			// toolStripSeparator4
			// 
			this.toolStripSeparator4.AutoSize = false;
			this.toolStripSeparator4.Name = "toolStripSeparator4";
			this.toolStripSeparator4.Size = new System.Drawing.Size(133, 3);
			// 
			// resetLayoutToolStripMenuItem
			// 
			this.resetLayoutToolStripMenuItem.Name = "resetLayoutToolStripMenuItem";
			this.resetLayoutToolStripMenuItem.Size = new System.Drawing.Size(136, 22);
			this.resetLayoutToolStripMenuItem.Text = "重置布局(&R)";
			this.resetLayoutToolStripMenuItem.Click += new System.EventHandler(this.resetLayoutToolStripMenuItem_Click);
			// 
			// toolStripLabel2
			// 
			this.toolStripLabel2.AutoSize = false;
			this.toolStripLabel2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.toolStripLabel2.Image = Properties.Resources.fgFooter;
			this.toolStripLabel2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.toolStripLabel2.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
			this.toolStripLabel2.Margin = new System.Windows.Forms.Padding(5, 0, 5, 0);
			this.toolStripLabel2.Name = "toolStripLabel2";
			this.toolStripLabel2.Size = new System.Drawing.Size(10, 26);
			this.toolStripLabel2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.toolStripLabel2.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay;
			// 
			// toolsToolStripMenuItem
			// 
			this.toolsToolStripMenuItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
			this.toolsToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.databaseToolsToolStripMenuItem,
			this.toolStripSeparator3,
			this.menuItemReHotfix,
			this.optionToolStripMenuItem});
			this.toolsToolStripMenuItem.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
			this.toolsToolStripMenuItem.ForeColor = System.Drawing.Color.White;
			this.toolsToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.toolsToolStripMenuItem.Margin = new System.Windows.Forms.Padding(5, 0, 5, 0);
			this.toolsToolStripMenuItem.Name = "toolsToolStripMenuItem";
			this.toolsToolStripMenuItem.Size = new System.Drawing.Size(90, 26);
			this.toolsToolStripMenuItem.Text = "工具(&T)";
			this.toolsToolStripMenuItem.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// databaseToolsToolStripMenuItem
			// 
			this.databaseToolsToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.databaseBackupToolStripMenuItem,
			this.databaseRestoreToolStripMenuItem,
			this.databaseMaintainToolStripMenuItem});
			this.databaseToolsToolStripMenuItem.Name = "databaseToolsToolStripMenuItem";
			this.databaseToolsToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
			this.databaseToolsToolStripMenuItem.Text = "数据库工具(&D)";
			// 
			// databaseBackupToolStripMenuItem
			// 
			this.databaseBackupToolStripMenuItem.Name = "databaseBackupToolStripMenuItem";
			this.databaseBackupToolStripMenuItem.Size = new System.Drawing.Size(148, 22);
			this.databaseBackupToolStripMenuItem.Text = "备份数据库(&B)";
			this.databaseBackupToolStripMenuItem.Click += new System.EventHandler(this.databaseBackupToolStripMenuItem_Click);
			// 
			// databaseRestoreToolStripMenuItem
			// 
			this.databaseRestoreToolStripMenuItem.Name = "databaseRestoreToolStripMenuItem";
			this.databaseRestoreToolStripMenuItem.Size = new System.Drawing.Size(148, 22);
			this.databaseRestoreToolStripMenuItem.Text = "还原数据库(&R)";
			this.databaseRestoreToolStripMenuItem.Click += new System.EventHandler(this.databaseRestoreToolStripMenuItem_Click);
			// 
			// databaseMaintainToolStripMenuItem
			// 
			this.databaseMaintainToolStripMenuItem.Name = "databaseMaintainToolStripMenuItem";
			this.databaseMaintainToolStripMenuItem.Size = new System.Drawing.Size(148, 22);
			this.databaseMaintainToolStripMenuItem.Text = "数据库维护(&M)";
			this.databaseMaintainToolStripMenuItem.Click += new System.EventHandler(this.databaseMaintainToolStripMenuItem_Click);
			// 
			// toolStripSeparator3
			// 
			this.toolStripSeparator3.AutoSize = false;
			this.toolStripSeparator3.Name = "toolStripSeparator3";
			this.toolStripSeparator3.Size = new System.Drawing.Size(149, 3);
			// 
			// menuItemReHotfix
			// 
			this.menuItemReHotfix.Name = "menuItemReHotfix";
			this.menuItemReHotfix.Size = new System.Drawing.Size(152, 22);
			this.menuItemReHotfix.Text = "打全部补丁(&P)";
			this.menuItemReHotfix.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			this.menuItemReHotfix.Click += new System.EventHandler(this.menuItemReHotfix_Click);
			// 
			// optionToolStripMenuItem
			// 
			this.optionToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("optionToolStripMenuItem.Image")));
			this.optionToolStripMenuItem.Name = "optionToolStripMenuItem";
			this.optionToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
			this.optionToolStripMenuItem.Text = "选项(&O)";
			this.optionToolStripMenuItem.Click += new System.EventHandler(this.optionToolStripMenuItem_Click);
			// 
			// toolStripLabel1
			// 
			this.toolStripLabel1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.toolStripLabel1.Image = Properties.Resources.fgFooter;
			this.toolStripLabel1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.toolStripLabel1.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
			this.toolStripLabel1.Margin = new System.Windows.Forms.Padding(5, 0, 5, 0);
			this.toolStripLabel1.Name = "toolStripLabel1";
			this.toolStripLabel1.Size = new System.Drawing.Size(10, 26);
			this.toolStripLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.toolStripLabel1.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay;
			// 
			// helpToolStripMenuItem
			// 
			this.helpToolStripMenuItem.AutoSize = false;
			this.helpToolStripMenuItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
			this.helpToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.helpContentToolStripMenuItem,
			this.helpWebToolStripMenuItem,
			this.toolStripSeparator2,
			this.aboutToolStripMenuItem});
			this.helpToolStripMenuItem.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
			this.helpToolStripMenuItem.ForeColor = System.Drawing.Color.White;
			this.helpToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.helpToolStripMenuItem.Margin = new System.Windows.Forms.Padding(5, 0, 5, 0);
			this.helpToolStripMenuItem.Name = "helpToolStripMenuItem";
			this.helpToolStripMenuItem.Size = new System.Drawing.Size(90, 26);
			this.helpToolStripMenuItem.Text = "帮助(&H)";
			this.helpToolStripMenuItem.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// helpContentToolStripMenuItem
			// 
			this.helpContentToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("helpContentToolStripMenuItem.Image")));
			this.helpContentToolStripMenuItem.Name = "helpContentToolStripMenuItem";
			this.helpContentToolStripMenuItem.Size = new System.Drawing.Size(136, 22);
			this.helpContentToolStripMenuItem.Text = "帮助主题(&H)";
			this.helpContentToolStripMenuItem.Click += new System.EventHandler(this.contentToolStripMenuItem_Click);
			// 
			// helpWebToolStripMenuItem
			// 
			this.helpWebToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("helpWebToolStripMenuItem.Image")));
			this.helpWebToolStripMenuItem.Name = "helpWebToolStripMenuItem";
			this.helpWebToolStripMenuItem.Size = new System.Drawing.Size(136, 22);
			this.helpWebToolStripMenuItem.Text = "网上服务(&W)";
			this.helpWebToolStripMenuItem.Click += new System.EventHandler(this.webToolStripMenuItem_Click);
			// 
			// toolStripSeparator2
			// 
			this.toolStripSeparator2.AutoSize = false;
			this.toolStripSeparator2.Name = "toolStripSeparator2";
			this.toolStripSeparator2.Size = new System.Drawing.Size(133, 3);
			// 
			// aboutToolStripMenuItem
			// 
			this.aboutToolStripMenuItem.Name = "aboutToolStripMenuItem";
			this.aboutToolStripMenuItem.Size = new System.Drawing.Size(136, 22);
			this.aboutToolStripMenuItem.Text = "关于(&A)";
			this.aboutToolStripMenuItem.Click += new System.EventHandler(this.aboutToolStripMenuItem_Click);
			// 
			// timerAutoBackup
			// 
			this.timerAutoBackup.Interval = 59999;
			this.timerAutoBackup.Tick += new System.EventHandler(this.timerAutoBackup_Tick);
			// 
			// webBrowserForICC
			// 
			this.webBrowserForICC.AllowWebBrowserDrop = false;
			this.webBrowserForICC.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.webBrowserForICC.IsWebBrowserContextMenuEnabled = false;
			this.webBrowserForICC.Location = new System.Drawing.Point(411, 24);
			this.webBrowserForICC.MinimumSize = new System.Drawing.Size(20, 20);
			this.webBrowserForICC.Name = "webBrowserForICC";
			this.webBrowserForICC.ScriptErrorsSuppressed = true;
			this.webBrowserForICC.ScrollBarsEnabled = false;
			this.webBrowserForICC.Size = new System.Drawing.Size(110, 30);
			this.webBrowserForICC.TabIndex = 13;
			this.webBrowserForICC.WebBrowserShortcutsEnabled = false;
			// 
			// MainWindow
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(520, 337);
			this.Controls.Add(this.webBrowserForICC);
			this.Controls.Add(this.mainTabControl);
			this.Controls.Add(this.statusBarMain);
			this.Controls.Add(this.mainMenuStrip);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Name = "MainWindow";
			this.TitleImage = Properties.Resources.logo3;
			this.WindowState = System.Windows.Forms.FormWindowState.Maximized;
			this.Shown += new System.EventHandler(this.MainWindow_Shown);
			this.Activated += new System.EventHandler(this.MainWindow_Activated);
			this.Deactivate += new System.EventHandler(this.MainWindow_Deactivate);
			this.Closing += new System.ComponentModel.CancelEventHandler(this.MainWindow_Closing);
			this.Resize += new System.EventHandler(this.MainWindow_Resize);
			this.LocationChanged += new System.EventHandler(this.MainWindow_LocationChanged);
			this.statusBarMain.ResumeLayout(false);
			this.statusBarMain.PerformLayout();
			this.mainToolStrip.ResumeLayout(false);
			this.mainToolStrip.PerformLayout();
			this.toolStripContextMenuStrip.ResumeLayout(false);
			this.mainMenuStrip.ResumeLayout(false);
			this.mainMenuStrip.PerformLayout();
			this.ResumeLayout(false);
		}

		/// <summary>
		/// Runs the startup steps in order: the docking window and menu tree, user assemblies, menu
		/// rows, the portal tab, the status bar and the backup timer. An exception from any step
		/// that does not catch its own skips all later steps, including registering
		/// DisplayDoubleScreen, and shows one generic error; the constructor still completes.
		/// </summary>
		private void InitializeSystem()
		{
			try
			{
				InitDockingWindows();
				UserAssemblys.InitAssemblys();
				LoadBusinessMenu();
				InitInitialPages();
				SetWindowStatus();
				StartAutoBackupTimers();
				Tools.DisplayDoubleScreenHandler = new Tools.DisplayDoubleScreenDelegate(DisplayDoubleScreen);
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
				RetailMessageBox.ShowError(UFIDA_Retail_ControlPanel.RES_STR_INFO_0029);
			}
		}

		/// <summary>
		/// Called through Tools.DisplayDoubleScreenHandler, possibly from other threads; Invoke
		/// runs DisplayHandler on the UI thread and waits for it. Returns false only when
		/// marshalling or the refresh throws.
		/// </summary>
		public bool DisplayDoubleScreen(object hashTable)
		{
			try
			{
				DisplayDelegate display = new DisplayDelegate(DisplayHandler);
				Invoke(display, new object[] { hashTable });
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
				return false;
			}
			return true;
		}

		/// <summary>
		/// Hands the data to the dual-view form through its Tag and lets it redraw; does nothing
		/// when no second-screen form was created.
		/// </summary>
		public void DisplayHandler(object hashTable)
		{
			if (dualViewForm != null)
			{
				dualViewForm.Tag = hashTable;
				dualViewForm.RefreshForm();
			}
		}

		/// <summary>
		/// The backup timer starts only for a local database with IsAutoBackup on; the tick handler
		/// decides the exact minute.
		/// </summary>
		private void StartAutoBackupTimers()
		{
			if (!AppConfig.Instance.IsLocalDatabase())
			{
				return;
			}
			if (SysPara.GetBoolean("IsAutoBackup"))
			{
				timerAutoBackup.Start();
			}
		}

		/// <summary>
		/// Builds the business menu as docked content registered under the RES_STR_INFO_0056 text.
		/// That text is the key every later lookup in this class uses, so all of them follow if the
		/// resource changes.
		/// </summary>
		private void InitDockingWindows()
		{
			dockingManager = new DockingManager(this, (Crownwood.DotNetMagic.Common.VisualStyle)2);
			dockingManager.Contents.Clear();
			SetStyle(ControlStyles.DoubleBuffer, true);
			SetStyle(ControlStyles.AllPaintingInWmPaint, true);
			dockingManager.InnerControl = mainTabControl;
			dockingManager.OuterControl = statusBarMain;

			businessMenuTreeControl = new TreeControl();
			businessMenuTreeControl.SetTreeControlStyle((TreeControlStyles)4);
			businessMenuTreeControl.AutoEdit = false;
			businessMenuTreeControl.BackColor = Color.FromArgb(232, 242, 251);
			businessMenuTreeControl.GroupSelectedForeColor = Color.FromArgb(198, 113, 20);
			businessMenuTreeControl.GroupHotForeColor = Color.FromArgb(67, 133, 219);
			businessMenuTreeControl.GroupExtraHeight = 17;
			businessMenuTreeControl.GroupExtraLeft = 10;
			businessMenuTreeControl.GroupFont = new Font("SIMHEI", 10.5f, FontStyle.Bold);
			businessMenuTreeControl.SelectedBackColor = Color.FromArgb(33, 108, 175);
			businessMenuTreeControl.GroupArrows = true;
			businessMenuTreeControl.GroupClickExpand = (ClickExpandAction)2;

			List<Image> images = new List<Image>();
			foreach (Image image in imageListSystemMenu.Images)
			{
				images.Add(image);
			}
			Content content = dockingManager.Contents.Add(businessMenuTreeControl, UFIDA_Retail_ControlPanel.RES_STR_INFO_0056, images, 0);
			// Docked left and then switched to auto-hide, which is the default layout that
			// ResetLayout rebuilds.
			dockingManager.AddContentWithState(content, Crownwood.DotNetMagic.Docking.State.DockLeft);
			dockingManager.ToggleContentAutoHide(content);
			dockingManager.ResizeBarColor = Color.FromArgb(71, 129, 203);
			dockingManager.ResizeBarVector = 4;
			dockingManager.CaptionFont = new Font("SIMHEI", 10.5f, FontStyle.Bold);
			dockingManager.InactiveTextColor = Color.FromArgb(40, 100, 180);
			content.CaptionBar = true;
			dockingManager.BackColor = Color.FromArgb(216, 232, 248);
			dockingManager.PlainTabBorder = true;

			// A saved layout replaces the default just built. A read-only file is made writable
			// first, since ExitSystem saves the layout back to this same path.
			businessMenuStyleFilePath = GetBusinessMenuStyleFilePath();
			if (!File.Exists(businessMenuStyleFilePath))
			{
				return;
			}
			if ((File.GetAttributes(businessMenuStyleFilePath) & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
			{
				File.SetAttributes(businessMenuStyleFilePath, FileAttributes.Normal);
			}
			dockingManager.LoadConfigFromFile(businessMenuStyleFilePath);
		}

		/// <summary>
		/// Builds DataPath plus \Xml\Menu\MenuBusinessMenuStyle.xml and resolves it through
		/// Tools.GetTemplateFileFullName; with DataPath D:\Data the name passed in is
		/// D:\Data\Xml\Menu\MenuBusinessMenuStyle.xml.
		/// </summary>
		private string GetBusinessMenuStyleFilePath()
		{
			return Tools.GetTemplateFileFullName(string.Format("{0}\\Xml\\Menu\\MenuBusinessMenuStyle.xml", SysPara.GetString("DataPath")));
		}

		/// <summary>
		/// Clears all tabs and adds the portal as the first desk page. CloseTabPage leaves open any
		/// page whose control text equals RES_STR_INFO_0057, the title RefreshInformation uses to
		/// find this portal. SelectFirstPage relies on the portal staying at index 0. Failures are
		/// only logged.
		/// </summary>
		private void InitInitialPages()
		{
			try
			{
				mainTabControl.TabPages.Clear();
				FrmPortal portal = new FrmPortal(this);
				TabPage page = new TabPage(portal.Text, portal, true);
				page.InactiveBackColor = Color.Empty;
				page.InactiveTextBackColor = Color.Empty;
				page.InactiveTextColor = Color.Empty;
				page.ISDeskPage = true;
				page.MOUSEMove = false;
				page.SelectBackColor = Color.Empty;
				page.Selected = true;
				page.SelectTextBackColor = Color.Empty;
				page.SelectTextColor = Color.FromArgb(4, 99, 189);
				mainTabControl.TabPages.Add(page);
				portal.ActivateFirstControl();
			}
			catch (Exception ex)
			{
				Logger.WriteLine("MainWindows InitInitialPages:" + ex.Message);
			}
		}

		/// <summary>
		/// Sets the window title to the store name, or to empty when none is set. The status bar
		/// manager is created before the clock timer is enabled, because each tick calls into that
		/// instance. The about item's text is rebuilt here from the product title, overriding
		/// ApplyUIText.
		/// </summary>
		private void SetWindowStatus()
		{
			string storeName = Tools.GetStringSysPara("StoreName");
			if (!string.IsNullOrEmpty(storeName))
			{
				Text = storeName;
			}
			else
			{
				Text = string.Empty;
			}
			_statusmgmt = new StatusBarManager(statusBarMain, imglstStatus);
			StatusBarManager.ShowStatusText("正在启动...", 0);
			StatusBarManager.ShowKeyboard();
			StatusBarManager.ShowOperator(Tools.GetStringSysPara("操作员名称"));
			StatusBarManager.ShowSquad(Tools.GetStringSysPara("班次名称"));
			tmr_Clock.Enabled = true;
			aboutToolStripMenuItem.Text = string.Format(UFIDA_Retail_ControlPanel.RES_STR_INFO_0020, ProductInformation.Title);
		}

		/// <summary>
		/// Shared by closing and restarting. Returns false and saves nothing when any open data
		/// window refuses to close. Otherwise it saves the docking layout and the logout time; a
		/// failure there is logged and still counts as success.
		/// </summary>
		private bool ExitSystem()
		{
			if (!ReleaseObjects())
			{
				return false;
			}
			try
			{
				dockingManager.SaveConfigToFile(businessMenuStyleFilePath);
				SaveLogoutDate();
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
			}
			return true;
		}

		/// <summary>
		/// Closes tab forms from the last index back, which keeps earlier indices valid if closing
		/// a form removes its tab through the Disposed handler set in OpenVoucherPage. Then every
		/// single-instance window is closed. An exception ends the pass and is only logged.
		/// </summary>
		private void ClosedChildWindows()
		{
			try
			{
				for (int i = mainTabControl.TabPages.Count - 1; i >= 0; i--)
				{
					TabPage page = mainTabControl.TabPages[i];
					if (page.Control != null)
					{
						Form form = page.Control as Form;
						if (form != null)
						{
							form.Close();
						}
					}
				}
				foreach (Form window in htUniqueWindow.Values)
				{
					window.Close();
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
			}
		}

		/// <summary>
		/// Stamps the operator's logout time as DateTime.Now in the current culture's default text
		/// form. Single quotes in the operator id are doubled for the SQL literal, so ab'c becomes
		/// ab''c. Errors are only logged.
		/// </summary>
		private void SaveLogoutDate()
		{
			string operatorId = SysPara.GetString("OperatorID");
			string sql = string.Format("update operator set fdtmLogoutTime = '{0}' where fchrId = '{1}'", DateTime.Now.ToString(), (operatorId ?? string.Empty).Replace("'", "''"));
			try
			{
				SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
			}
		}

		/// <summary>
		/// Asks every IDataWindow tab, last first, and then every single-instance window whether it
		/// may close. Each tab is selected before its CanClose runs, so that page is the visible
		/// one during the check. The first refusal returns false and leaves the remaining windows
		/// unasked.
		/// </summary>
		private bool ReleaseObjects()
		{
			for (int i = mainTabControl.TabPages.Count - 1; i >= 0; i--)
			{
				TabPage page = mainTabControl.TabPages[i];
				if (page.Control == null)
				{
					continue;
				}
				IDataWindow dataWindow = page.Control as IDataWindow;
				if (dataWindow != null)
				{
					mainTabControl.SelectedTab = page;
					if (!dataWindow.CanClose())
					{
						return false;
					}
				}
			}
			foreach (Form window in htUniqueWindow.Values)
			{
				IDataWindow dataWindow = window as IDataWindow;
				if (dataWindow != null && !dataWindow.CanClose())
				{
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// Does nothing while CanRestart is false, and during a re-login with ReLoginAutoUpload the
		/// data-exchange task must restart first. ExitSystem may still veto. After that, the same
		/// executable is started from the base directory with the /r argument. This window is then
		/// disposed with isRestart set, and the process exits with code 0 whether or not Dispose
		/// throws.
		/// </summary>
		public void Restart()
		{
			if (!CanRestart)
			{
				return;
			}
			if (isReLogin && SysPara.GetBoolean("ReLoginAutoUpload"))
			{
				if (!DataExchangeTaskManager.Instance.Restart())
				{
					return;
				}
			}
			if (!ExitSystem())
			{
				return;
			}
			ClosedChildWindows();
			string baseDirectory = AppDomain.CurrentDomain.BaseDirectory;
			string exePath = Path.Combine(baseDirectory, "UFIDA.Retail.ControlPanel.exe");
			ProcessStartInfo startInfo = new ProcessStartInfo(exePath);
			startInfo.WorkingDirectory = baseDirectory;
			startInfo.Arguments = "/r";
			Process.Start(startInfo);
			try
			{
				isRestart = true;
				// isRestart makes Dispose skip the plain exit backup, while the re-login backup
				// rule still applies.
				Dispose();
				isRestart = false;
				Environment.Exit(0);
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
				Environment.Exit(0);
			}
		}

		/// <summary>
		/// Adds no prompt of its own; every check is the one Restart makes.
		/// </summary>
		public void RestartWithConfirm()
		{
			Restart();
		}

		/// <summary>
		/// Runs the first leaf whose trimmed text equals the name; a name the tree does not hold is
		/// ignored.
		/// </summary>
		public void RunMenu(string menuName)
		{
			Node node = FindMenu(menuName);
			if (node != null)
			{
				RunSelectNode(node);
			}
		}

		/// <summary>
		/// Returns the hyphen-joined path of every leaf under each top-level node; leaf Receipt in
		/// folder Docs under root Sales gives "Sales-Docs-Receipt". FindMenu and RunMenu match on
		/// the leaf text alone, not on this path.
		/// </summary>
		public string[] GetAllMenuNameList()
		{
			ArrayList names = new ArrayList();
			foreach (Node node in businessMenuTreeControl.Nodes)
			{
				names.AddRange(GetAllMenuNameListByNode(node.Text, node));
			}
			return names.ToArray(typeof(string)) as string[];
		}

		public bool IsMenuExist(string menuName)
		{
			return FindMenu(menuName) != null;
		}

		/// <summary>
		/// Closes only the first tab with that exact title and discards the result of the close.
		/// </summary>
		public void CloseTabPage(string caption)
		{
			foreach (TabPage page in mainTabControl.TabPages)
			{
				if (page.Title == caption)
				{
					CloseTabPage(page);
					break;
				}
			}
		}

		/// <summary>
		/// isReLogin is cleared only if Restart returns, which happens when the restart was
		/// refused; a completed restart ends the process.
		/// </summary>
		public void ReLogin()
		{
			isReLogin = true;
			Restart();
			isReLogin = false;
		}

		/// <summary>
		/// Null when no tab is selected or the selected page hosts a control that is not a Form.
		/// </summary>
		public Form GetSelectedPageForm()
		{
			TabPage page = mainTabControl.SelectedTab;
			if (page != null && page.Control is Form)
			{
				return (Form)page.Control;
			}
			return null;
		}

		/// <summary>
		/// Re-reads the docked menu's visibility each time the view menu opens, since that
		/// visibility can also change outside this item, for example through ResetLayout or a
		/// loaded layout file.
		/// </summary>
		private void viewToolStripMenuItem_DropDownOpening(object sender, System.EventArgs e)
		{
			bussinessMenuToolStripMenuItem.Checked = dockingManager.Contents[UFIDA_Retail_ControlPanel.RES_STR_INFO_0056].Visible;
		}

		/// <summary>
		/// Recurses into nodes that have children, extending the prefix with a hyphen. A childless
		/// node is listed only if it carries a BusinessNode, so an empty folder adds nothing.
		/// </summary>
		private System.Collections.ArrayList GetAllMenuNameListByNode(string parentName, Node pNode)
		{
			ArrayList names = new ArrayList();
			foreach (Node node in pNode.Nodes)
			{
				if (node.Nodes.Count > 0)
				{
					string folderName = string.Format("{0}-{1}", parentName, node.Text);
					names.AddRange(GetAllMenuNameListByNode(folderName, node));
				}
				else if (node.Tag is BusinessNode)
				{
					names.Add(string.Format("{0}-{1}", parentName, node.Text));
				}
			}
			return names;
		}

		public Node FindMenu(string menuName)
		{
			foreach (Node node in businessMenuTreeControl.Nodes)
			{
				Node found = FindTreeNodeByMenuName(menuName, node);
				if (found != null)
				{
					return found;
				}
			}
			return null;
		}

		/// <summary>
		/// Depth-first search that compares only childless nodes whose Tag is a BusinessNode, so a
		/// folder with a matching title is never returned. When titles repeat, the first match in
		/// tree order wins.
		/// </summary>
		private Node FindTreeNodeByMenuName(string menuName, Node pNode)
		{
			if (pNode.Nodes.Count == 0)
			{
				if (pNode.Tag is BusinessNode && pNode.Text.Trim() == menuName)
				{
					return pNode;
				}
				return null;
			}
			foreach (Node child in pNode.Nodes)
			{
				Node found = FindTreeNodeByMenuName(menuName, child);
				if (found != null)
				{
					return found;
				}
			}
			return null;
		}

		/// <summary>
		/// Selects index 0, which is the portal page while it remains first.
		/// </summary>
		public void SelectFirstPage()
		{
			mainTabControl.SelectedIndex = 0;
		}

		/// <summary>
		/// Returns false when there is no page or control, when the control is not a Form, or when
		/// its data window refuses to close. Returns true for the portal page without closing it.
		/// The menu node's link to this page is cleared first, so the next menu click builds a
		/// fresh page. The page is disposed and removed only if the form is hidden after Close;
		/// otherwise it stays and true is still returned.
		/// </summary>
		public bool CloseTabPage(TabPage page)
		{
			if (page == null)
			{
				return false;
			}
			Control pageControl = page.Control;
			if (pageControl == null)
			{
				return false;
			}
			if (pageControl.Text == UFIDA_Retail_ControlPanel.RES_STR_INFO_0057)
			{
				return true;
			}
			IDataWindow dataWindow = pageControl as IDataWindow;
			if (dataWindow != null && !dataWindow.CanClose())
			{
				return false;
			}
			if (page.Tag != null)
			{
				MenuItemTreeNode menuNode = page.Tag as MenuItemTreeNode;
				if (menuNode != null)
				{
					menuNode.DataItem = null;
				}
				page.Tag = null;
			}
			Form form = pageControl as Form;
			if (form == null)
			{
				return false;
			}
			if (SysPara.GetBoolean("IsTouchPanel"))
			{
				KeyboardControl.RemoveParentHandle(form.Handle);
			}
			form.Close();
			if (!form.Visible)
			{
				// Dispose also fires the Disposed handler added in OpenVoucherPage, which can
				// already have removed the page; the Contains check keeps the removal here from
				// acting on a page that is gone.
				form.Dispose();
				lock (mainTabControl)
				{
					if (mainTabControl.TabPages.Contains(page))
					{
						mainTabControl.TabPages.Remove(page);
					}
				}
			}
			return true;
		}

		/// <summary>
		/// Used by the tab strip's close button; acts on the selected tab only.
		/// </summary>
		public void CloseTabPage()
		{
			if (mainTabControl.SelectedTab != null)
			{
				CloseTabPage(mainTabControl.SelectedTab);
			}
		}

		/// <summary>
		/// Creates the screen for a menu leaf by reflection, with constructor arguments chosen by
		/// UI type. Voucher, list, normal and dialog screens get (main window, template) when a
		/// template is set, and no arguments otherwise. Data-exchange screens always get none,
		/// because their template names a method that OpenCdxsPage runs later. Any other type gets
		/// the main window alone. Returns null after showing an error when the type name is empty
		/// or creation fails.
		/// </summary>
		private Control CreateBusinessControl(BusinessNode oNode)
		{
			Control control = null;
			if (oNode.TypeName == null || oNode.TypeName.Length <= 0)
			{
				RetailMessageBox.ShowError(UFIDA_Retail_ControlPanel.RES_STR_INFO_0031);
				return control;
			}
			object[] args;
			switch (oNode.UIType)
			{
				case UITypes.Voucher:
				case UITypes.List:
				case UITypes.Normal:
				case UITypes.Dialog:
					if (oNode.Template != null && oNode.Template.Length > 0)
					{
						args = new object[] { this, oNode.Template };
					}
					else
					{
						args = null;
					}
					break;
				case UITypes.Cdxs:
					args = null;
					break;
				default:
					args = new object[] { this };
					break;
			}
			try
			{
				// An empty assembly name means the type lives in this executable's assembly;
				// otherwise the named assembly is loaded and the returned handle unwrapped. Both
				// paths match the type name ignoring case.
				if (oNode.AssemblyName == null || oNode.AssemblyName.Length <= 0)
				{
					control = GetType().Assembly.CreateInstance(oNode.TypeName, true, BindingFlags.Default, null, args, CultureInfo.CurrentCulture, null) as Control;
				}
				else
				{
					control = Activator.CreateInstance(oNode.AssemblyName, oNode.TypeName, true, BindingFlags.Default, null, args, CultureInfo.CurrentCulture, null).Unwrap() as Control;
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLine(Tools.GetExceptionMesssage(ex));
				RetailMessageBox.ShowError(UFIDA_Retail_ControlPanel.RES_STR_INFO_0032 + Tools.GetExceptionMesssage(ex));
			}
			// A screen implementing IHelpWindow can switch off the F1 link; every other screen
			// gets it whenever the menu row has one.
			bool showHelp = true;
			IHelpWindow helpWindow = control as IHelpWindow;
			if (helpWindow != null)
			{
				showHelp = helpWindow.ShowHelp;
			}
			if (showHelp)
			{
				SetHelpLink(control, oNode.HelpLink);
			}
			if (control != null)
			{
				control.Focus();
			}
			return control;
		}

		/// <summary>
		/// Stores the help topic in the control's Tag and hooks HelpRequested, so pressing F1 in
		/// the screen reaches octrl_HelpRequested. Any Tag the screen had set itself is
		/// overwritten.
		/// </summary>
		private void SetHelpLink(Control octrl, string helplink)
		{
			if (octrl == null)
			{
				return;
			}
			if (helplink != null && helplink.Length > 0)
			{
				octrl.Tag = helplink;
				octrl.HelpRequested += new HelpEventHandler(octrl_HelpRequested);
			}
		}

		/// <summary>
		/// Fetches every menu row joined with its sub-menu details, ordered by menu name. The
		/// current operator's authority rows are left-joined as fchrMenuAssigned, which is null
		/// where the operator has no right. The result is returned as DataSet XML for the XSLT in
		/// LoadBusinessMenu. On failure it shows an error and returns an empty string.
		/// </summary>
		private string LoadMenuData()
		{
			string operatorId = Tools.GetStringSysPara("操作员ID");
			string connectionString = Tools.GetStringSysPara("SysConn");
			string sql = string.Format("SELECT a.fchrMenuName, fchrTitle, fchrSuperName, fintGrade, fbitEnd, fintIndex, fchrType, fchrAssembly, fchrClassType, fchrUIType, b.fchrTemplate, fchrHelpLink, b.fchrExpr,c.fchrmenuname AS fchrMenuAssigned FROM viewMenu AS a INNER JOIN SubMenu AS b ON a.fchrMenuName=b.fchrMenuName LEFT JOIN (SELECT * FROM Authority WHERE fchrId='{0}') AS c ON a.fchrMenuName=c.fchrMenuName ORDER BY a.fchrMenuName", (operatorId ?? string.Empty).Replace("'", "''"));
			string menuXml = string.Empty;
			DataSet dataSet = null;
			CursorHelper.SetCursorWaiting();
			try
			{
				dataSet = SqlAccess.ExecuteDataset(connectionString, CommandType.Text, sql);
				menuXml = dataSet.GetXml();
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
				RetailMessageBox.ShowException(UFIDA_Retail_ControlPanel.RES_STR_INFO_0033);
			}
			finally
			{
				if (dataSet != null)
				{
					dataSet.Clear();
					dataSet.Dispose();
				}
				CursorHelper.RestoreCursor();
			}
			return menuXml;
		}

		/// <summary>
		/// Fills the menu tree. The DataSet XML is transformed by MenuItems.xslt from DataPath into
		/// root/rootitem/childitem elements, and each rootitem becomes a top-level node unless its
		/// condition expression evaluates false. An empty or failed query makes the parsing fail,
		/// which is reported with its own message and can leave the tree partly or wholly empty.
		/// </summary>
		protected void LoadBusinessMenu()
		{
			string menuXml = LoadMenuData();
			TreeControl tree = businessMenuTreeControl;
			tree.Nodes.Clear();
			tree.ImageList = imageListBussinessMenu;
			MemoryStream stream = null;
			try
			{
				XslTransform transform = new XslTransform();
				string xsltPath = string.Format("{0}\\xml\\menu\\MenuItems.xslt", SysPara.GetString("DataPath"));
				transform.Load(xsltPath);
				StringReader reader = new StringReader(menuXml);
				XPathDocument source = new XPathDocument(reader);
				stream = new MemoryStream();
				transform.Transform(source, null, stream, (XmlResolver)null);
				// Rewinds the stream so the second XPathDocument reads the transform output from
				// its start.
				stream.Position = 0L;
				XPathDocument menuDocument = new XPathDocument(stream);
				XPathNavigator navigator = menuDocument.CreateNavigator();
				XPathExpression expression = navigator.Compile("descendant::root/rootitem");
				XPathNodeIterator iterator = navigator.Select(expression);
				while (iterator.MoveNext())
				{
					MenuItemTreeNode rootNode = new MenuItemTreeNode(MenuItemTreeNodeTypes.Root, iterator.Current.GetAttribute("title", ""));
					string condition = iterator.Current.GetAttribute("condition", "");
					if (condition != null && condition.Length > 0 && !Tools.EvaluateExpression(condition))
					{
						continue;
					}
					rootNode.ImageIndex = 0;
					rootNode.SelectedImageIndex = 1;
					rootNode.ForeColor = Color.FromArgb(17, 80, 128);
					tree.Nodes.Add(rootNode);
					TransChildNodes(iterator, ref rootNode);
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
				RetailMessageBox.ShowException(UFIDA_Retail_ControlPanel.RES_STR_INFO_0034);
			}
			finally
			{
				// The double-click handler is attached even when loading fails.
				tree.DoubleClick += new EventHandler(tv_DoubleClick);
				if (stream != null)
				{
					stream.Close();
				}
			}
		}

		/// <summary>
		/// Adds the childitem elements under the current XML element to parentnode, recursing into
		/// folders. An item's enabled attribute is parsed as a boolean, and when true its condition
		/// can still disable it. Enabled FOLDER items, in any letter case, recurse, while other
		/// enabled items become leaves carrying a BusinessNode built from their attributes. A
		/// disabled item with XML children is kept as a folder so its enabled descendants can show.
		/// A non-top-level node left with no children removes itself, so folders with nothing
		/// visible disappear.
		/// </summary>
		private void TransChildNodes(XPathNodeIterator iterator, ref MenuItemTreeNode parentnode)
		{
			// Clones the navigator so the nested Select cannot move the caller's iterator.
			XPathNavigator navigator = iterator.Current.Clone();
			XPathNodeIterator children = navigator.Select("childitem");
			while (children.MoveNext())
			{
				bool enabled = Convert.ToBoolean(children.Current.GetAttribute("enabled", ""));
				string condition = children.Current.GetAttribute("condition", "");
				if (enabled && condition != null && condition.Length > 0)
				{
					enabled = Tools.EvaluateExpression(condition);
				}
				if (enabled)
				{
					MenuItemTreeNode childNode = new MenuItemTreeNode(MenuItemTreeNodeTypes.Child, children.Current.GetAttribute("title", ""));
					childNode.ForeColor = Color.FromArgb(33, 99, 150);
					string type = children.Current.GetAttribute("type", "");
					if (type.ToUpper().Equals("FOLDER"))
					{
						childNode.ImageIndex = BusinessMenuImages.Folder;
						childNode.SelectedImageIndex = BusinessMenuImages.SelectedFolder;
						parentnode.Nodes.Add(childNode);
						TransChildNodes(children, ref childNode);
					}
					else
					{
						string assembly = children.Current.GetAttribute("assembly", "");
						string classType = children.Current.GetAttribute("classtype", "");
						string template = children.Current.GetAttribute("template", "");
						string uiType = children.Current.GetAttribute("uitype", "");
						string helpLink = children.Current.GetAttribute("helplink", "");
						string name = children.Current.GetAttribute("name", "");
						childNode.ImageIndex = BusinessMenuImages.Leaf;
						childNode.Tag = new BusinessNode(assembly, classType, template, uiType, helpLink, condition, name);
						parentnode.Nodes.Add(childNode);
					}
				}
				else if (children.Current.HasChildren)
				{
					MenuItemTreeNode folderNode = new MenuItemTreeNode(MenuItemTreeNodeTypes.Child, children.Current.GetAttribute("title", ""));
					folderNode.ForeColor = Color.FromArgb(33, 99, 150);
					folderNode.ImageIndex = BusinessMenuImages.Folder;
					folderNode.SelectedImageIndex = BusinessMenuImages.Folder;
					parentnode.Nodes.Add(folderNode);
					TransChildNodes(children, ref folderNode);
				}
			}
			if (parentnode.Parent != null && parentnode.Nodes.Count <= 0)
			{
				parentnode.Parent.Nodes.Remove(parentnode);
			}
		}

		public string InstallPath
		{
			get { return AppConfig.Instance.RootDirectory; }
		}

		public string ConnectionString
		{
			get { return SysPara.ConnectionString; }
		}

		/// <summary>
		/// The message type's integer value is what StatusBarManager receives as the status kind.
		/// </summary>
		public void SetStatusText(string Text, StatusMessageType StateType)
		{
			StatusBarManager.ShowStatusText(Text, (int)StateType);
		}

		// A list window prints its data and layout through the main window, on the report
		// printer.
		public void DoPrint(string Data, bool IsDataFile, string Style, bool IsStyleFile, string StylePath)
		{
			UFIDA.Retail.RetailPrint.PrintControl.Instance.DoPrint(Data, IsDataFile, Style, IsStyleFile, StylePath);
		}

		/// <summary>
		/// Forwards unchanged to the shared print control, as DoPrint does.
		/// </summary>
		public void DoPrintPreview(string Data, bool IsDataFile, string Style, bool IsStyleFile, string StylePath)
		{
			UFIDA.Retail.RetailPrint.PrintControl.Instance.DoPrintPreview(Data, IsDataFile, Style, IsStyleFile, StylePath);
		}

		public void DoPageSetup(string Data, bool IsDataFile, string Style, bool IsStyleFile, string StylePath)
		{
			UFIDA.Retail.RetailPrint.PrintControl.Instance.DoPageSetup(Data, IsDataFile, Style, IsStyleFile, StylePath);
		}

		/// <summary>
		/// F1 handler for screens with a help link: when the help file exists, it opens that file
		/// at the topic held in the sender's Tag. The event is always marked handled, so F1 never
		/// passes on to a parent control's handler.
		/// </summary>
		private void octrl_HelpRequested(object sender, HelpEventArgs hlpevent)
		{
			string helpLink = null;
			if (!File.Exists(Help_Path))
			{
				hlpevent.Handled = true;
				return;
			}
			try
			{
				Control control = sender as Control;
				if (control != null && control.Tag != null)
				{
					helpLink = control.Tag.ToString();
				}
			}
			catch (Exception ex)
			{
				StatusBarManager.ShowStatusText("无效帮助链接(" + ex.Message + ")", 2);
				helpLink = null;
			}
			if (helpLink != null && helpLink.Length > 0)
			{
				Help.ShowHelp(this, Help_Path, helpLink);
			}
			hlpevent.Handled = true;
		}

		/// <summary>
		/// Used for forms created outside the menu, such as receipts. A tab whose title equals the
		/// form's text gets the form swapped in and is selected; otherwise a new page opens with no
		/// menu node linked to it. Controls that are not forms are ignored.
		/// </summary>
		public void OpenTabPage(Control pageControl)
		{
			Form form = pageControl as Form;
			if (form == null)
			{
				return;
			}
			TabPage page = GetTabPage(form.Text);
			if (page == null)
			{
				OpenVoucherPage(pageControl);
				return;
			}
			page.Control = pageControl;
			page.Selected = true;
		}

		protected void dockingManager_ContentShownOrHidden(Content obj, EventArgs e)
		{
			bussinessMenuToolStripMenuItem.Checked = obj.Visible;
		}

		/// <summary>
		/// Each 1000 ms tick refreshes the clock through the manager created in SetWindowStatus.
		/// </summary>
		private void tmr_Clock_Tick(object sender, System.EventArgs e)
		{
			_statusmgmt.RefreshClock();
		}

		/// <summary>
		/// Linear search by exact title; the first match wins.
		/// </summary>
		private TabPage GetTabPage(string caption)
		{
			foreach (TabPage page in mainTabControl.TabPages)
			{
				if (page.Title == caption)
				{
					return page;
				}
			}
			return null;
		}

		/// <summary>
		/// Decides how a menu leaf opens. A node already linked to a page selects that page, except
		/// data-exchange entries, which fall through. Next, any tab whose title equals the node
		/// text is selected. Only after both checks is a new screen created. Folders and nodes
		/// without a BusinessNode do nothing.
		/// </summary>
		private void RunSelectNode(Node treeNode)
		{
			MenuItemTreeNode menuNode = treeNode as MenuItemTreeNode;
			if (menuNode == null || menuNode.Tag == null)
			{
				return;
			}
			BusinessNode businessNode = (BusinessNode)menuNode.Tag;
			if (businessNode.TypeName.Length <= 0)
			{
				return;
			}
			if (menuNode.DataItem != null && businessNode.UIType != UITypes.Cdxs)
			{
				OpenExistPage(menuNode);
				return;
			}
			if (GetTabPage(menuNode.Text) != null)
			{
				OpenExistPage(GetTabPage(menuNode.Text));
				return;
			}
			OpenNewPage(menuNode);
		}

		/// <summary>
		/// Creates the screen, lets an ICheckableForm refuse to open, and registers it with the
		/// touch keyboard. It then routes the screen by UI type: voucher and list become tabs, data
		/// exchange a confirmed tab, dialog a modal window, and normal a single-instance window.
		/// Other UI types get no page here. Any exception is shown with the type name, and the
		/// cursor is restored in every case.
		/// </summary>
		private void OpenNewPage(MenuItemTreeNode tnMenuItem)
		{
			CursorHelper.SetCursorWaiting();
			BusinessNode businessNode = (BusinessNode)tnMenuItem.Tag;
			try
			{
				Control control = CreateBusinessControl(businessNode);
				if (control == null)
				{
					RetailMessageBox.ShowError(UFIDA_Retail_ControlPanel.RES_STR_INFO_0035);
					return;
				}
				ICheckableForm checkableForm = control as ICheckableForm;
				if (checkableForm != null && !checkableForm.CanOpen())
				{
					return;
				}
				if (SysPara.GetBoolean("IsTouchPanel"))
				{
					KeyboardControl.AddParentHandle(control.Handle);
					// For the receipt screen the keyboard is started once if none is running,
					// anchored above the window's bottom edge, and then hidden.
					if (businessNode.TypeName == "UFIDA.Retail.RetailReceipt.FormRetail")
					{
						if (!KeyboardControl.IsRunning())
						{
							KeyboardControl.OpenKeyboard(Location.X, Location.Y + Height - 184, true, (InputMode)0, SysPara.GetBoolean("IspopVirtkeyboard"));
							KeyboardControl.AddParentHandle(Handle);
						}
						KeyboardControl.Hide();
					}
				}
				switch (businessNode.UIType)
				{
					case UITypes.Voucher:
					case UITypes.List:
						OpenVoucherPage(tnMenuItem, control);
						break;
					case UITypes.Cdxs:
						OpenCdxsPage(tnMenuItem, control);
						break;
					case UITypes.Dialog:
						OpenDialog(control);
						break;
					case UITypes.Normal:
						OpenWindow(control);
						break;
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
				RetailMessageBox.ShowError(string.Format(UFIDA_Retail_ControlPanel.RES_STR_INFO_0036, businessNode.TypeName, ex.Message));
			}
			finally
			{
				CursorHelper.RestoreCursor();
			}
		}

		/// <summary>
		/// A second window of an already open type is not shown; AddUniqueWindow brings the
		/// existing one forward and returns null.
		/// </summary>
		private void OpenWindow(Control windowToOpen)
		{
			Tracer.WriteLine("打开窗体...");
			Form window = AddUniqueWindow(windowToOpen);
			if (window != null)
			{
				window.Show();
				window.BringToFront();
			}
		}

		/// <summary>
		/// Shown modally with this window as owner; a control that is not a form is ignored.
		/// </summary>
		private void OpenDialog(Control controlToAdd)
		{
			Tracer.WriteLine("打开对话框...");
			Form dialog = controlToAdd as Form;
			if (dialog != null)
			{
				Tracer.WriteLine(dialog.Text);
				dialog.ShowDialog(this);
			}
		}

		/// <summary>
		/// The IsStartup and IsShutdown flags are read and cleared on every call, so a flag set for
		/// one automatic run applies only once. Without either flag the user must confirm, with No
		/// as the default button.
		/// </summary>
		private void OpenCdxsPage(MenuItemTreeNode tnMenuItem, Control controlToAdd)
		{
			Tracer.WriteLine("打开数据交换页...");
			bool isStartup = Convert.ToBoolean(AppContext.GetData("IsStartup"));
			bool isShutdown = Convert.ToBoolean(AppContext.GetData("IsShutdown"));
			AppContext.SetData("IsStartup", false);
			AppContext.SetData("IsShutdown", false);
			if (!isStartup && !isShutdown && RetailMessageBox.ShowQuestion(UFIDA_Retail_ControlPanel.RES_STR_INFO_0037, MessageBoxDefaultButton.Button2) == DialogResult.No)
			{
				return;
			}
			controlToAdd.ForeColor = mainTabControl.ForeColor;
			controlToAdd.BackColor = mainTabControl.BackColor;
			string title = tnMenuItem.Text;
			Form form = controlToAdd as Form;
			if (form != null)
			{
				form.Text = title;
			}
			// When a tab with this title already exists, it is selected as it is, without the
			// newly created control.
			TabPage page = GetTabPage(title);
			if (page == null)
			{
				page = new TabPage(title, controlToAdd, false);
				page.InactiveBackColor = Color.Empty;
				page.InactiveTextBackColor = Color.Empty;
				page.InactiveTextColor = Color.Empty;
				page.ISDeskPage = false;
				page.MOUSEMove = false;
				page.SelectBackColor = Color.Empty;
				page.Selected = true;
				page.SelectTextBackColor = Color.Empty;
				page.SelectTextColor = Color.FromArgb(255, 255, 255);
				mainTabControl.TabPages.Add(page);
				tnMenuItem.DataItem = page;
				page.Tag = tnMenuItem;
			}
			mainTabControl.SelectedTab = page;
			BusinessNode businessNode = (BusinessNode)tnMenuItem.Tag;
			// Runs the method named by the node's template on the selected tab's control, which is
			// the existing page's control when the tab was reused. Errors are logged and shown.
			try
			{
				Control pageControl = mainTabControl.SelectedTab.Control;
				pageControl.GetType().InvokeMember(businessNode.Template, BindingFlags.InvokeMethod, null, pageControl, null);
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
				RetailMessageBox.ShowError(ex.Message);
			}
		}

		/// <summary>
		/// Selects the page linked from the menu node unless it is already selected.
		/// </summary>
		private void OpenExistPage(MenuItemTreeNode tnMenuItem)
		{
			TabPage page = tnMenuItem.DataItem as TabPage;
			if (page != null && !mainTabControl.SelectedTab.Equals(page))
			{
				mainTabControl.SelectedTab = page;
			}
		}

		/// <summary>
		/// Links node and page both ways: the node's DataItem finds the page on the next click, and
		/// the page's Tag lets CloseTabPage and the Disposed handler clear that link.
		/// </summary>
		private void OpenVoucherPage(MenuItemTreeNode tnMenuItem, Control controlToAdd)
		{
			Tracer.WriteLine("打开单据页...");
			TabPage page = OpenVoucherPage(controlToAdd);
			tnMenuItem.DataItem = page;
			page.Tag = tnMenuItem;
		}

		/// <summary>
		/// Builds a non-desk tab titled by IDataWindow.Title when the control has one, else by its
		/// Text. The form's Activated handlers run once right away, and both handler lists are kept
		/// for the main window to replay. The page is then added, and the closure below captures it
		/// for removal on dispose.
		/// </summary>
		private TabPage OpenVoucherPage(Control controlToAdd)
		{
			controlToAdd.ForeColor = mainTabControl.ForeColor;
			controlToAdd.BackColor = mainTabControl.BackColor;
			string title;
			IDataWindow dataWindow = controlToAdd as IDataWindow;
			if (dataWindow != null)
			{
				title = dataWindow.Title;
			}
			else
			{
				title = controlToAdd.Text;
			}
			TabPage page = new TabPage(title, controlToAdd, false);
			page.InactiveBackColor = Color.Empty;
			page.InactiveTextBackColor = Color.Empty;
			page.InactiveTextColor = Color.Empty;
			page.ISDeskPage = false;
			page.MOUSEMove = false;
			page.SelectBackColor = Color.Empty;
			page.Selected = true;
			page.SelectTextBackColor = Color.Empty;
			page.SelectTextColor = Color.FromArgb(255, 255, 255);
			ActivatedDelegate = GetObjectEventList(controlToAdd as Form, "EVENT_ACTIVATED");
			if (ActivatedDelegate != null)
			{
				for (int i = 0; i != ActivatedDelegate.Length; i++)
				{
					Invoke(ActivatedDelegate[i], null);
				}
			}
			DeactivateDelegate = GetObjectEventList(controlToAdd as Form, "EVENT_DEACTIVATE");
			mainTabControl.TabPages.Add(page);
			// A screen that closes itself (its own 退出) takes its tab and its menu link with it, as
			// CloseTabPage does, so the next menu click opens it anew.
			controlToAdd.Disposed += delegate
			{
				MenuItemTreeNode menuNode = page.Tag as MenuItemTreeNode;
				if (menuNode != null && menuNode.DataItem == page)
				{
					menuNode.DataItem = null;
				}
				mainTabControl.TabPages.Remove(page);
			};
			return page;
		}

		/// <summary>
		/// Reads the control's protected Events list by reflection and returns the handlers stored
		/// under a static key field of Form, such as EVENT_ACTIVATED. Returns null when the
		/// property, the list, the key field or any handler is missing; otherwise it returns one
		/// delegate per subscribed handler.
		/// </summary>
		public Delegate[] GetObjectEventList(Control p_Control, string p_EventName)
		{
			PropertyInfo eventsProperty = p_Control.GetType().GetProperty("Events", BindingFlags.Instance | BindingFlags.NonPublic);
			if (eventsProperty == null)
			{
				return null;
			}
			EventHandlerList eventList = eventsProperty.GetValue(p_Control, null) as EventHandlerList;
			if (eventList == null)
			{
				return null;
			}
			FieldInfo eventKeyField = typeof(Form).GetField(p_EventName, BindingFlags.Static | BindingFlags.NonPublic);
			if (eventKeyField == null)
			{
				return null;
			}
			Delegate handler = eventList[eventKeyField.GetValue(p_Control)];
			if (handler == null)
			{
				return null;
			}
			return handler.GetInvocationList();
		}

		/// <summary>
		/// Registers a normal window under its type name and hooks Closed to unregister it. If that
		/// type is already registered, the existing window is restored from minimized and brought
		/// forward, and null is returned so the caller shows nothing.
		/// </summary>
		private Form AddUniqueWindow(Control controlToAdd)
		{
			Form window = controlToAdd as Form;
			if (window == null)
			{
				return null;
			}
			string key = window.GetType().Name;
			if (htUniqueWindow.Contains(key))
			{
				window = htUniqueWindow[key] as Form;
				if (window.WindowState == FormWindowState.Minimized)
				{
					window.WindowState = FormWindowState.Normal;
				}
				window.BringToFront();
				return null;
			}
			htUniqueWindow.Add(key, window);
			window.Closed += new EventHandler(normalForm_Closed);
			return window;
		}

		/// <summary>
		/// Uses the sender's type name, the same key AddUniqueWindow chose.
		/// </summary>
		private void normalForm_Closed(object sender, System.EventArgs e)
		{
			string key = sender.GetType().Name;
			if (htUniqueWindow.Contains(key))
			{
				htUniqueWindow.Remove(key);
			}
		}

		/// <summary>
		/// A top-level node with no children gets a warning instead of running.
		/// </summary>
		private void tv_DoubleClick(object sender, System.EventArgs e)
		{
			Node selectedNode = businessMenuTreeControl.SelectedNode;
			if (selectedNode == null)
			{
				return;
			}
			if (selectedNode.Parent == null && selectedNode.Nodes.Count <= 0)
			{
				RetailMessageBox.ShowExclamation(UFIDA_Retail_ControlPanel.RES_STR_INFO_0038);
				return;
			}
			RunSelectNode(selectedNode);
		}

		/// <summary>
		/// Close sequence in which each step can cancel: stopping the data-exchange task when
		/// ShutdownAutoUpload is on, then ExitSystem's data-window checks and saves, then the
		/// user's confirmation. Only after all three are child windows closed and, in touch mode,
		/// the keyboard.
		/// </summary>
		private void MainWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			if (SysPara.GetBoolean("ShutdownAutoUpload"))
			{
				if (!DataExchangeTaskManager.Instance.Stop())
				{
					e.Cancel = true;
					return;
				}
			}
			if (!ExitSystem())
			{
				e.Cancel = true;
				return;
			}
			if (DialogResult.No == RetailMessageBox.ShowQuestion(UFIDA_Retail_ControlPanel.RES_STR_INFO_0019))
			{
				e.Cancel = true;
				return;
			}
			ClosedChildWindows();
			if (SysPara.GetBoolean("IsTouchPanel"))
			{
				KeyboardControl.CloseKeyboard();
			}
		}

		private void sb_Sys_MouseEnter(object sender, System.EventArgs e)
		{
			if (sbp_Status != null)
			{
				sbp_Status.ToolTipText = sbp_Status.Text;
			}
		}

		/// <summary>
		/// Keeps the touch keyboard's minimized spot at the window's lower left, inside the border.
		/// X moves by half the border width plus 1, so a 1040-pixel window with a 1024-pixel client
		/// area gives Location.X + 9. Y is 29 pixels above the window's bottom edge.
		/// </summary>
		private void MainWindow_Resize(object sender, System.EventArgs e)
		{
			if (SysPara.GetBoolean("IsTouchPanel") && KeyboardControl.IsRunning())
			{
				KeyboardControl.SetMinLocation(Location.X + (Width - ClientSize.Width) / 2 + 1, Location.Y + Height - 29);
				KeyboardControl.SetPosition((KeyBoardPosition)2);
			}
		}

		/// <summary>
		/// Same action as the help-topics menu item.
		/// </summary>
		private void toolStripButtonHelp_Click(object sender, System.EventArgs e)
		{
			helpContentToolStripMenuItem.PerformClick();
		}

		private void exitToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			Close();
		}

		private void reLoginToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			ReLogin();
		}

		private void statusBarToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			statusBarToolStripMenuItem.Checked = !statusBarToolStripMenuItem.Checked;
			statusBarMain.Visible = statusBarToolStripMenuItem.Checked;
		}

		/// <summary>
		/// Flips the check mark, then shows or hides the docked menu by its content key to match.
		/// </summary>
		private void bussinessMenuToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			bussinessMenuToolStripMenuItem.Checked = !bussinessMenuToolStripMenuItem.Checked;
			if (!bussinessMenuToolStripMenuItem.Checked)
			{
				dockingManager.HideContent(dockingManager.Contents[UFIDA_Retail_ControlPanel.RES_STR_INFO_0056]);
				return;
			}
			dockingManager.ShowContent(dockingManager.Contents[UFIDA_Retail_ControlPanel.RES_STR_INFO_0056]);
		}

		private void optionToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			FrmOption optionForm = new FrmOption(this);
			optionForm.ShowDialog();
		}

		/// <summary>
		/// Opens the help file at its start; errors are only logged.
		/// </summary>
		private void contentToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			try
			{
				Help.ShowHelp(this, AppConfig.Instance.HelpPath);
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
			}
		}

		/// <summary>
		/// Launches the browser process with the service site; a launch failure is logged and
		/// reported.
		/// </summary>
		private void webToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			try
			{
				Process.Start("IExplore.exe", "http://www.vendor.example/");
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
				RetailMessageBox.ShowException(UFIDA_Retail_ControlPanel.RES_STR_INFO_0040);
			}
		}

		private void aboutToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			FrmAbout aboutForm = new FrmAbout();
			aboutForm.ShowDialog(this);
		}

		private void toolBarToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			toolBarToolStripMenuItem.Checked = !toolBarToolStripMenuItem.Checked;
			mainToolStrip.Visible = toolBarToolStripMenuItem.Checked;
		}

		private void optionToolStripButton_Click(object sender, System.EventArgs e)
		{
			optionToolStripMenuItem.PerformClick();
		}

		/// <summary>
		/// The three display-style items act as a radio group: all are unchecked, the chosen one is
		/// checked, and every tool strip item is switched to that style.
		/// </summary>
		private void showImageAndTextToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			UncheckToolStripItemDisplayStyle();
			showImageAndTextToolStripMenuItem.Checked = true;
			SetToolStripDisplayStyle(ToolStripItemDisplayStyle.ImageAndText);
		}

		private void showTextToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			UncheckToolStripItemDisplayStyle();
			showTextToolStripMenuItem.Checked = true;
			SetToolStripDisplayStyle(ToolStripItemDisplayStyle.Text);
		}

		private void showImageToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			UncheckToolStripItemDisplayStyle();
			showImageToolStripMenuItem.Checked = true;
			SetToolStripDisplayStyle(ToolStripItemDisplayStyle.Image);
		}

		/// <summary>
		/// Applies to every item on the tool strip, separators included.
		/// </summary>
		private void SetToolStripDisplayStyle(ToolStripItemDisplayStyle toolStripItemDisplayStyle)
		{
			foreach (ToolStripItem item in mainToolStrip.Items)
			{
				item.DisplayStyle = toolStripItemDisplayStyle;
			}
		}

		private void UncheckToolStripItemDisplayStyle()
		{
			showImageAndTextToolStripMenuItem.Checked = false;
			showImageToolStripMenuItem.Checked = false;
			showTextToolStripMenuItem.Checked = false;
		}

		/// <summary>
		/// Screens can clear this to block Restart and ReLogin until they set it back.
		/// </summary>
		public bool CanRestart
		{
			get { return _canRestart; }
			set { _canRestart = value; }
		}

		/// <summary>
		/// Opens the drawer when a device is configured; a missing device does nothing, and device
		/// errors are only logged.
		/// </summary>
		public void OpenCashDrawer()
		{
			try
			{
				ICashDrawerControl cashDrawer = DeviceManager.getCashDrawer();
				if (cashDrawer != null)
				{
					cashDrawer.openDrawer();
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
			}
		}

		public void OpenReceipt(string parimaryKey, string dataSourceName, string receiptTemplateName)
		{
			OpenReceipt(parimaryKey, dataSourceName, receiptTemplateName, null);
		}

		/// <summary>
		/// Does nothing when the helper returns no form; otherwise OpenTabPage reuses a tab with
		/// the same title or opens a new one.
		/// </summary>
		public void OpenReceipt(string parimaryKey, string dataSourceName, string receiptTemplateName, string title)
		{
			Form receiptForm = HandleEventHelper.GetReceiptForm(parimaryKey, dataSourceName, receiptTemplateName, title);
			if (receiptForm == null)
			{
				return;
			}
			OpenTabPage(receiptForm);
		}

		/// <summary>
		/// Finds the portal tab by the resource title that CloseTabPage also protects and asks it
		/// to refresh; does nothing when the tab or the portal is missing.
		/// </summary>
		public void RefreshInformation()
		{
			TabPage page = GetTabPage(UFIDA_Retail_ControlPanel.RES_STR_INFO_0057);
			if (page == null)
			{
				return;
			}
			FrmPortal portal = page.Control as FrmPortal;
			if (portal == null)
			{
				return;
			}
			portal.RefreshInformation();
		}

		/// <summary>
		/// Unlike CloseTabPage(string), returns the outcome: true when no tab has the title,
		/// otherwise whatever CloseTabPage(TabPage) returns.
		/// </summary>
		public bool CloseTheTabPage(string caption)
		{
			bool closed = true;
			foreach (TabPage page in mainTabControl.TabPages)
			{
				if (page.Title == caption)
				{
					closed = CloseTabPage(page);
					break;
				}
			}
			return closed;
		}

		private void mainTabControl_ClosePressed(object sender, System.EventArgs e)
		{
			CloseTabPage();
		}

		private void databaseBackupToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			new FrmDatabaseBackup().ShowDialog();
		}

		private void databaseRestoreToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			// The restored database takes effect at a restart, made once the dialog is closed and disposed.
			DialogResult result;
			using (FrmDatabaseRestore restore = new FrmDatabaseRestore())
			{
				result = restore.ShowDialog();
			}
			if (result == DialogResult.OK)
			{
				Restart();
			}
		}

		/// <summary>
		/// Opens TestForm from the tool strip button the designer keeps hidden.
		/// </summary>
		private void toolStripButton1_Click(object sender, System.EventArgs e)
		{
			new TestForm().ShowDialog();
		}

		/// <summary>
		/// Runs after the window first shows. A local database that is not an online store is set
		/// to full recovery, and the log shrink runs on a background worker. A dual view is started
		/// for each secondary screen when supported, and the small browser gets a chat page when a
		/// remote server is configured. Each part logs its own errors, and the window is activated
		/// at the end.
		/// </summary>
		private void MainWindow_Shown(object sender, System.EventArgs e)
		{
			if (SysPara.IsLocalDatabase() && !SysPara.IsOnlineStore())
			{
				try
				{
					string sql = string.Format("ALTER DataBase [{0}] SET RECOVERY FULL", (SysPara.DataBaseName ?? string.Empty).Replace("]", "]]"));
					SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
				}
				catch (Exception ex)
				{
					Logger.WriteLine(string.Format(UFIDA_Retail_ControlPanel.RES_STR_INFO_0028, ex.Message, ex.StackTrace));
				}
			}
			// The worker runs ShrinkDatabaseLog off the UI thread; nothing waits for it or reads a
			// result.
			BackgroundWorker worker = new BackgroundWorker();
			worker.DoWork += new DoWorkEventHandler(bgw_DoWork);
			worker.RunWorkerAsync();
			try
			{
				if (SysPara.GetBoolean("IsSupportDualview"))
				{
					for (int i = 0; i < Screen.AllScreens.Length; i++)
					{
						if (!Screen.AllScreens[i].Primary)
						{
							// The thread only posts ShowFormDoubleScreen back with BeginInvoke, so
							// the form itself is created on the UI thread.
							System.Threading.Thread thread = new System.Threading.Thread(new System.Threading.ThreadStart(ThreadProc));
							thread.Start();
							SysPara.AddSysPara("DualViewForm", dualViewForm);
						}
					}
				}
				string remoteServer = SysPara.GetString("RM_RemoteServer", string.Empty);
				if (!string.IsNullOrEmpty(remoteServer))
				{
					string storeName = Tools.GetStringSysPara("StoreName");
					string encodedStoreName = urlEncode(storeName);
					if (!remoteServer.Contains("http://"))
					{
						remoteServer = "http://" + remoteServer;
					}
					// The store name enters the page script percent-encoded by urlEncode, and the
					// server value becomes the script's source.
					webBrowserForICC.DocumentText =
						"<html><body><script language='javascript'>var hjUserData='"
						+ encodedStoreName
						+ "||||||||';</script><!--5107LiveChatCode--><div style='display:none'><a href='http://www.vendor.example/icc/'> 在线客服</a></div><script id='HJLiveChatPageScript' language='javascript' type='text/javascript' src='"
						+ remoteServer
						+ "'></script><div style='display:none'><a href=' http://www.vendor.example/icc/'> 网站在线客服系统</a></div><!--5107LiveChatCode--></Body></html>";
				}
				else
				{
					webBrowserForICC.Visible = false;
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
				Logger.WriteLine(ex.StackTrace);
			}
			Activate();
		}

		/// <summary>
		/// Runs on the thread started in MainWindow_Shown and returns as soon as the call is
		/// posted.
		/// </summary>
		public void ThreadProc()
		{
			MethodInvoker showDualView = new MethodInvoker(ShowFormDoubleScreen);
			BeginInvoke(showDualView);
		}

		/// <summary>
		/// Creates one borderless, maximized dual-view form on the first non-primary screen found
		/// and stops there.
		/// </summary>
		private void ShowFormDoubleScreen()
		{
			for (int i = 0; i < Screen.AllScreens.Length; i++)
			{
				if (!Screen.AllScreens[i].Primary)
				{
					dualViewForm = new FormDualView();
					dualViewForm.DesignModel = false;
					dualViewForm.Location = Screen.AllScreens[i].Bounds.Location;
					dualViewForm.WindowState = FormWindowState.Maximized;
					dualViewForm.FormBorderStyle = FormBorderStyle.None;
					dualViewForm.Show();
					return;
				}
			}
		}

		/// <summary>
		/// Runs on the worker thread; ShrinkDatabaseLog catches its own errors.
		/// </summary>
		private void bgw_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
		{
			ShrinkDatabaseLog();
		}

		private void databaseMaintainToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			FrmDatabaseMaintain maintainForm = new FrmDatabaseMaintain();
			maintainForm.ShowDialog();
		}

		/// <summary>
		/// Runs a backup when the current hour and minute match AutoBackupTime. With "21:30" the
		/// parts are 21 and 30, and any tick during 21:30 starts the backup. A value without
		/// exactly one colon makes the tick do nothing. The 59999 ms interval is just under a
		/// minute, so each minute sees at least one tick. Backup errors are logged and shown as a
		/// warning.
		/// </summary>
		private void timerAutoBackup_Tick(object sender, System.EventArgs e)
		{
			string backupTime = SysPara.GetString("AutoBackupTime");
			string[] timeParts = backupTime.Split(':');
			if (timeParts.Length != 2)
			{
				return;
			}
			int hour = Convert.ToInt32(timeParts[0]);
			int minute = Convert.ToInt32(timeParts[1]);
			DateTime scheduled = DateTime.Now.Date.AddHours(hour).AddMinutes(minute);
			if (DateTime.Now.Hour != scheduled.Hour || DateTime.Now.Minute != scheduled.Minute)
			{
				return;
			}
			DatabaseBackupManager backupManager = new DatabaseBackupManager();
			try
			{
				backupManager.AutoBackupDatabase();
			}
			catch (Exception ex)
			{
				Logger.WriteLine(ex.Message);
				RetailMessageBox.ShowWarningOld(UFIDA_Retail_ControlPanel.RES_STR_INFO_0041 + ex.Message);
			}
		}

		private void resetLayoutToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			ResetLayout();
		}

		/// <summary>
		/// Drops all docking content and re-adds the menu tree, docked left and auto-hidden as at
		/// startup; the saved layout file is not read.
		/// </summary>
		private void ResetLayout()
		{
			dockingManager.Contents.Clear();
			List<Image> images = new List<Image>();
			foreach (Image image in imageListSystemMenu.Images)
			{
				images.Add(image);
			}
			Content content = dockingManager.Contents.Add(businessMenuTreeControl, UFIDA_Retail_ControlPanel.RES_STR_INFO_0056, images, 0);
			dockingManager.AddContentWithState(content, Crownwood.DotNetMagic.Docking.State.DockLeft);
			dockingManager.ToggleContentAutoHide(content);
		}

		/// <summary>
		/// Overload for a page found by title rather than through a menu node's link.
		/// </summary>
		private void OpenExistPage(TabPage tabPage)
		{
			if (tabPage != null && !mainTabControl.SelectedTab.Equals(tabPage))
			{
				mainTabControl.SelectedTab = tabPage;
			}
		}

		private void statusBarMain_Click(object sender, System.EventArgs e)
		{
		}

		/// <summary>
		/// Touch mode only. When no keyboard is running, CloseKeyboard is called first and the
		/// keyboard then opens at the same lower-left spot the resize handlers use, with this
		/// window registered as its parent. A running keyboard is only repositioned.
		/// </summary>
		private void sbp_Keybord_Click(object sender, System.EventArgs e)
		{
			if (!SysPara.GetBoolean("IsTouchPanel"))
			{
				return;
			}
			if (!KeyboardControl.IsRunning())
			{
				KeyboardControl.CloseKeyboard();
				KeyboardControl.OpenKeyboard(Location.X + (Width - ClientSize.Width) / 2 + 1, Location.Y + Height - 29, true, (InputMode)0, SysPara.GetBoolean("IspopVirtkeyboard"));
				KeyboardControl.AddParentHandle(Handle);
				return;
			}
			KeyboardControl.SetPosition((KeyBoardPosition)0);
		}

		private void MainWindow_LocationChanged(object sender, System.EventArgs e)
		{
			if (SysPara.GetBoolean("IsTouchPanel") && KeyboardControl.IsRunning())
			{
				KeyboardControl.SetMinLocation(Location.X + (Width - ClientSize.Width) / 2 + 1, Location.Y + Height - 29);
				KeyboardControl.SetPosition((KeyBoardPosition)2);
			}
		}

		/// <summary>
		/// In touch mode the keyboard is re-anchored. Then the last voucher form's Activated
		/// handlers run on the UI thread, so that form reacts when the whole main window regains
		/// focus.
		/// </summary>
		private void MainWindow_Activated(object sender, System.EventArgs e)
		{
			if (SysPara.GetBoolean("IsTouchPanel") && KeyboardControl.IsRunning())
			{
				KeyboardControl.SetMinLocation(Location.X + (Width - ClientSize.Width) / 2 + 1, Location.Y + Height - 29);
				KeyboardControl.SetMinStyle(0);
			}
			if (ActivatedDelegate != null)
			{
				for (int i = 0; i != ActivatedDelegate.Length; i++)
				{
					Invoke(ActivatedDelegate[i], null);
				}
			}
		}

		/// <summary>
		/// Mirrors the activation replay, using the Deactivate handlers saved by OpenVoucherPage.
		/// </summary>
		private void MainWindow_Deactivate(object sender, System.EventArgs e)
		{
			if (DeactivateDelegate != null)
			{
				for (int i = 0; i != DeactivateDelegate.Length; i++)
				{
					Invoke(DeactivateDelegate[i], null);
				}
			}
		}

		/// <summary>
		/// Reapplies all patches and is refused during a data exchange. With a local database and
		/// no data service, the web server built from WebServerAddress and WebServerPort must
		/// answer, using the optional proxy settings, which default to off and empty strings. A
		/// local database or a data service also needs a user id. The three timestamp parameters
		/// are then set to a fixed early date before HotFixUpdater.Update runs.
		/// </summary>
		private void menuItemReHotfix_Click(object sender, System.EventArgs e)
		{
			if (DataExchangeTaskManager.Instance.IsDataExchanging())
			{
				RetailMessageBox.ShowWarningOld(UFIDA_Retail_ControlPanel.RES_STR_INFO_0058);
				return;
			}
			if (!AppConfig.Instance.UseDataService && AppConfig.Instance.IsLocalDatabase())
			{
				string serverUrl = string.Format("http://{0}:{1}", SysPara.GetSysPara("WebServerAddress"), SysPara.GetSysPara("WebServerPort"));
				bool enableProxy = false;
				if (SysPara.GetSysPara("EnableProxy") != null)
				{
					enableProxy = (bool)SysPara.GetSysPara("EnableProxy");
				}
				string proxyDomain = "";
				string proxyUser = "";
				string proxyPassword = "";
				if (SysPara.GetSysPara("ProxyDomain") != null)
				{
					proxyDomain = (string)SysPara.GetSysPara("ProxyDomain");
				}
				if (SysPara.GetSysPara("ProxyUser") != null)
				{
					proxyUser = (string)SysPara.GetSysPara("ProxyUser");
				}
				if (SysPara.GetSysPara("ProxyPwd") != null)
				{
					proxyPassword = (string)SysPara.GetSysPara("ProxyPwd");
				}
				if (!Tools.TestWebConnnection(serverUrl, enableProxy, proxyUser, proxyPassword, proxyDomain))
				{
					return;
				}
			}
			if (AppConfig.Instance.IsLocalDatabase() || AppConfig.Instance.UseDataService)
			{
				if (string.IsNullOrEmpty(AppConfig.Instance.UserId))
				{
					RetailMessageBox.ShowExclamation(UFIDA_Retail_ControlPanel.RES_STR_INFO_0042);
					return;
				}
			}
			try
			{
				CursorHelper.SetCursorWaiting();
				SysPara.AddSysPara("FileDateTime", "1999-01-01 12:00:00");
				SysPara.AddSysPara("DataBaseDateTime", "1999-01-01 12:00:00");
				SysPara.AddSysPara("TemplateDateTime", "1999-01-01 12:00:00");
				HotFixUpdater updater = new HotFixUpdater();
				updater.Update();
				CursorHelper.RestoreCursor();
			}
			catch (Exception ex)
			{
				RetailMessageBox.ShowWarningOld(UFIDA_Retail_ControlPanel.RES_STR_INFO_0043 + ex.Message);
			}
		}

		/// <summary>
		/// Percent-encodes every UTF-8 byte, letters included, in lowercase hex: 中 is the bytes E4
		/// B8 AD and becomes %e4%b8%ad.
		/// </summary>
		private string urlEncode(string str)
		{
			StringBuilder builder = new StringBuilder();
			byte[] bytes = Encoding.UTF8.GetBytes(str);
			for (int i = 0; i < bytes.Length; i++)
			{
				builder.Append("%" + Convert.ToString(bytes[i], 16));
			}
			return builder.ToString();
		}

		/// <summary>
		/// Replaces the designer's texts with resource strings. Runs from the constructor before
		/// SetWindowStatus, which rewrites the about item once more.
		/// </summary>
		private void ApplyUIText()
		{
			sbp_Status.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_sbp_Status_Text;
			sbp_Keybord.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_sbp_Keybord_Text;
			sbp_Operator.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_sbp_Operator_Text;
			sbp_Squad.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_sbp_Squad_Text;
			mainToolStrip.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_mainToolStrip_Text;
			showImageToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_showImageToolStripMenuItem_Text;
			showTextToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_showTextToolStripMenuItem_Text;
			showImageAndTextToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_showImageAndTextToolStripMenuItem_Text;
			optionToolStripButton.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_optionToolStripButton_Text;
			toolStripButtonHelp.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_toolStripButtonHelp_Text;
			toolStripButton1.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_toolStripButton1_Text;
			mainMenuStrip.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_mainMenuStrip_Text;
			systemToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_systemToolStripMenuItem_Text;
			reLoginToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_reLoginToolStripMenuItem_Text;
			exitToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_exitToolStripMenuItem_Text;
			viewToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_viewToolStripMenuItem_Text;
			toolBarToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_toolBarToolStripMenuItem_Text;
			statusBarToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_statusBarToolStripMenuItem_Text;
			bussinessMenuToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_bussinessMenuToolStripMenuItem_Text;
			resetLayoutToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_resetLayoutToolStripMenuItem_Text;
			toolsToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_toolsToolStripMenuItem_Text;
			databaseToolsToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_databaseToolsToolStripMenuItem_Text;
			databaseBackupToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_databaseBackupToolStripMenuItem_Text;
			databaseRestoreToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_databaseRestoreToolStripMenuItem_Text;
			databaseMaintainToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_databaseMaintainToolStripMenuItem_Text;
			menuItemReHotfix.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_menuItemReHotfix_Text;
			optionToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_optionToolStripMenuItem_Text;
			helpToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_helpToolStripMenuItem_Text;
			helpContentToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_helpContentToolStripMenuItem_Text;
			helpWebToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_helpWebToolStripMenuItem_Text;
			aboutToolStripMenuItem.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_MainWindow_aboutToolStripMenuItem_Text;
		}

		/// <summary>
		/// Wired only in touch-panel mode, so the on-screen keyboard is closed whenever the UI
		/// thread ends.
		/// </summary>
		private static void Application_ThreadExit(object sender, System.EventArgs e)
		{
			KeyboardControl.CloseKeyboard();
		}
	}

}
