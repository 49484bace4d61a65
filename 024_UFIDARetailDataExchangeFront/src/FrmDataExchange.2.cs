/*
 * Runs a store-to-server data exchange from a form. The form asks a CDXSTask for the list of data
 * items and builds a tree with an upload branch and a download branch under one root. Each checked
 * leaf is mirrored as a row in lvTask. StartExchange walks those rows in list order and hands each
 * item to the task by access mode and status. The task reports back through events: messages are
 * appended to listMsg and task rows are refreshed in place, and CDXSFinished either chains a
 * follow-up download for a new store or wraps up. The shared setting "DataExchangeRunning" is "2"
 * while a refresh runs and "0" when idle. The public DoExchangeFor* entry points need the Load
 * handler to have created myCDXSTask first.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Xml;

using System.IO;
using System.Collections;

namespace UFIDA.Retail.DataExchange.Front
{
	using UFIDA.Retail.Common;
	using UFIDA.Retail.Interfaces;

    /// <summary>
    /// frmCDXS 的摘要说明。
    /// </summary>
    public class FrmDataExchange : System.Windows.Forms.Form, IDataWindow
    {
        #region 变量定义

        /// <summary>
        /// Name of the one upload item that never gets a tree node. BuildDataItemTree hands it to
        /// the task as StoreStocksItem, and StartExchange appends it to the batch only when the
        /// batch already holds an upload row.
        /// </summary>
        const string C_Fix_DataItemName = "StoreStocks";
        private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.Splitter splitter1;
        private System.Windows.Forms.Splitter splitter2;
		private System.Windows.Forms.Panel panel3;
		private System.Windows.Forms.Splitter splitter3;
		private System.Windows.Forms.CheckBox chkCompressed;
		private System.Windows.Forms.TreeView tvData;
		private System.Windows.Forms.Button btnRefreshTskLst;
		private System.Windows.Forms.LinkLabel btnShowTree;
		private System.Windows.Forms.ToolTip toolTip1;
		private System.Windows.Forms.Button btnAuto;
		/// <summary>
		/// 必需的设计器变量。
		/// </summary>
		private System.ComponentModel.IContainer components;
		/// <summary>
		/// Item list from the last successful LoadDataItems call. While it is null, DoExchange
		/// closes the form and StartExchange refuses to run.
		/// </summary>
		private DataItemCollection _items;
		/// <summary>
		/// Holds the result of PreDataExchange, then the result of LoadDataItems, from
		/// btnRefreshTskLst_Click; both must succeed before an exchange can start.
		/// </summary>
		private bool blDoSync = false;
		/// <summary>
		/// Created in the Load handler, so it is null before Load runs. CanClose and the Closing
		/// handler treat null as nothing to wait for.
		/// </summary>
		private CDXSTask myCDXSTask = null;
		private ImageList imgList;
        private ImageList lvImgList;
        private ColumnHeader colHMode;
        private ColumnHeader colHTitle;
        private ColumnHeader colStatus;
        private ColumnHeader colHDesc;
        private ListView listMsg;
        private ListView lvTask;
        /// <summary>
        /// Cursor captured at construction; btnAuto_EnabledChanged restores it whenever the
        /// exchange button is enabled again.
        /// </summary>
        private Cursor bakCursor;

		/// <summary>
		/// 0 = 下载; 1 = 下载+存储; 2 = 上传.
		/// </summary>
		private int opType = -1;
        private ColumnHeader colHImg;
        private CheckBox chkRequestNew;
		/// <summary>
		/// Set during refresh when the system parameter StoreId is empty. The tree then shows only
		/// the storedefineinfo item, and the exchange starts by itself from inside
		/// BuildDataItemTree.
		/// </summary>
		private bool bNewStore = false;
		/// <summary>
		/// True only while myCDXSTask_CDXSFinished runs the follow-up download for a store that has
		/// just received its StoreId. During that run the tree hides storedefineinfo and every item
		/// whose ContentType is "true", and each item is requested regardless of status.
		/// </summary>
		private bool bAfterStore = false;
		/// <summary>
		/// Assigned in Load only when ParentForm implements IMainWindow; btnAuto_EnabledChanged
		/// writes CanRestart through it.
		/// </summary>
		private IMainWindow mainWindow;

        //存储存储基本档案信息的DataItem，tree视图和已选服务器移动数据项时用到此变量
        private ArrayList fixItemInfoList;
        private Panel palLeft;
        private Panel palTop;
        private Panel palButtom;
        private CheckBox chkShowDetail;
        private ContextMenuStrip contextMenuStrip1;
        private ToolStripMenuItem miExport;
        private ToolStripMenuItem miClear;
        private ToolStripSeparator toolStripMenuItem1;
        private Button btnImport;
        private ColumnHeader columnHeader1;
        private ColumnHeader columnHeader2;

        #endregion

        /// <summary>
        /// InitializeComponent must run first, because ApplyUIText and the layout lines below read
        /// and replace properties of the controls it creates.
        /// </summary>
        public FrmDataExchange()
        {
            InitializeComponent();

            this.ApplyUIText();

            bakCursor = this.Cursor;

            // Turns off WinForms cross-thread control checks for the whole process, not just for
            // this form.
            Control.CheckForIllegalCrossThreadCalls = false;

            // Lays the top buttons out right to left with 10-pixel gaps, starting from btnAuto.
            // This runs after ApplyUIText because the auto-sized widths change with the new texts.
            // With btnAuto.Left at 541 and btnImport.Width at 105, btnImport.Left becomes 426.
            this.btnImport.Left = btnAuto.Left - btnImport.Width - 10;
            this.btnRefreshTskLst.Left = btnImport.Left - btnRefreshTskLst.Width - 10;
            this.chkShowDetail.Left = chkRequestNew.Left - chkShowDetail.Width - 10;

            // User painting plus double buffering cuts flicker while the lists refresh during a
            // long exchange.
            this.SetStyle(ControlStyles.UserPaint, true);
            this.SetStyle(ControlStyles.AllPaintingInWmPaint, true);
            this.SetStyle(ControlStyles.DoubleBuffer, true);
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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmDataExchange));
            this.panel1 = new System.Windows.Forms.Panel();
            this.palLeft = new System.Windows.Forms.Panel();
            this.splitter1 = new System.Windows.Forms.Splitter();
            this.tvData = new System.Windows.Forms.TreeView();
            this.imgList = new System.Windows.Forms.ImageList(this.components);
            this.splitter2 = new System.Windows.Forms.Splitter();
            this.panel3 = new System.Windows.Forms.Panel();
            this.splitter3 = new System.Windows.Forms.Splitter();
            this.lvTask = new System.Windows.Forms.ListView();
            this.colHImg = new System.Windows.Forms.ColumnHeader();
            this.colHMode = new System.Windows.Forms.ColumnHeader();
            this.colHTitle = new System.Windows.Forms.ColumnHeader();
            this.colStatus = new System.Windows.Forms.ColumnHeader();
            this.colHDesc = new System.Windows.Forms.ColumnHeader();
            this.listMsg = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.contextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.miExport = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
            this.miClear = new System.Windows.Forms.ToolStripMenuItem();
            this.lvImgList = new System.Windows.Forms.ImageList(this.components);
            this.palTop = new System.Windows.Forms.Panel();
            this.btnImport = new System.Windows.Forms.Button();
            this.btnShowTree = new System.Windows.Forms.LinkLabel();
            this.btnRefreshTskLst = new System.Windows.Forms.Button();
            this.btnAuto = new System.Windows.Forms.Button();
            this.palButtom = new System.Windows.Forms.Panel();
            this.chkShowDetail = new System.Windows.Forms.CheckBox();
            this.chkCompressed = new System.Windows.Forms.CheckBox();
            this.chkRequestNew = new System.Windows.Forms.CheckBox();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.palLeft.SuspendLayout();
            this.panel3.SuspendLayout();
            this.contextMenuStrip1.SuspendLayout();
            this.palTop.SuspendLayout();
            this.palButtom.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(856, 8);
            this.panel1.TabIndex = 0;
            // 
            // palLeft
            // 
            this.palLeft.Controls.Add(this.splitter1);
            this.palLeft.Controls.Add(this.tvData);
            this.palLeft.Dock = System.Windows.Forms.DockStyle.Left;
            this.palLeft.Location = new System.Drawing.Point(0, 8);
            this.palLeft.Name = "palLeft";
            this.palLeft.Size = new System.Drawing.Size(220, 493);
            this.palLeft.TabIndex = 1;
            // 
            // splitter1
            // 
            this.splitter1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.splitter1.Location = new System.Drawing.Point(0, 489);
            this.splitter1.Name = "splitter1";
            this.splitter1.Size = new System.Drawing.Size(220, 4);
            this.splitter1.TabIndex = 3;
            this.splitter1.TabStop = false;
            // 
            // tvData
            // 
            this.tvData.CheckBoxes = true;
            this.tvData.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tvData.ImageIndex = 0;
            this.tvData.ImageList = this.imgList;
            this.tvData.Location = new System.Drawing.Point(0, 0);
            this.tvData.Name = "tvData";
            this.tvData.SelectedImageIndex = 0;
            this.tvData.Size = new System.Drawing.Size(220, 493);
            this.tvData.TabIndex = 4;
            this.tvData.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(this.tvData_AfterCheck);
            this.tvData.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.tvData_AfterSelect);
            // 
            // imgList
            // 
            this.imgList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imgList.ImageStream")));
            this.imgList.TransparentColor = System.Drawing.Color.Transparent;
            this.imgList.Images.SetKeyName(0, "传递.ico");
            this.imgList.Images.SetKeyName(1, "下载.ico");
            this.imgList.Images.SetKeyName(2, "上报.ico");
            this.imgList.Images.SetKeyName(3, "");
            this.imgList.Images.SetKeyName(4, "");
            this.imgList.Images.SetKeyName(5, "");
            this.imgList.Images.SetKeyName(6, "");
            this.imgList.Images.SetKeyName(7, "");
            this.imgList.Images.SetKeyName(8, "");
            this.imgList.Images.SetKeyName(9, "");
            this.imgList.Images.SetKeyName(10, "");
            // 
            // splitter2
            // 
            this.splitter2.Location = new System.Drawing.Point(220, 8);
            this.splitter2.Name = "splitter2";
            this.splitter2.Size = new System.Drawing.Size(2, 493);
            this.splitter2.TabIndex = 2;
            this.splitter2.TabStop = false;
            // 
            // panel3
            // 
            this.panel3.Controls.Add(this.splitter3);
            this.panel3.Controls.Add(this.lvTask);
            this.panel3.Controls.Add(this.listMsg);
            this.panel3.Controls.Add(this.palTop);
            this.panel3.Controls.Add(this.palButtom);
            this.panel3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel3.Location = new System.Drawing.Point(222, 8);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(634, 493);
            this.panel3.TabIndex = 3;
            // 
            // splitter3
            // 
            this.splitter3.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.splitter3.Location = new System.Drawing.Point(0, 296);
            this.splitter3.Name = "splitter3";
            this.splitter3.Size = new System.Drawing.Size(634, 2);
            this.splitter3.TabIndex = 3;
            this.splitter3.TabStop = false;
            // 
            // lvTask
            // 
            this.lvTask.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.colHImg,
            this.colHMode,
            this.colHTitle,
            this.colStatus,
            this.colHDesc});
            this.lvTask.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvTask.FullRowSelect = true;
            this.lvTask.GridLines = true;
            this.lvTask.Location = new System.Drawing.Point(0, 28);
            this.lvTask.Name = "lvTask";
            this.lvTask.Size = new System.Drawing.Size(634, 270);
            this.lvTask.SmallImageList = this.imgList;
            this.lvTask.StateImageList = this.imgList;
            this.lvTask.TabIndex = 10;
            this.lvTask.UseCompatibleStateImageBehavior = false;
            this.lvTask.View = System.Windows.Forms.View.Details;
            this.lvTask.SizeChanged += new System.EventHandler(this.lvTask_SizeChanged);
            this.lvTask.KeyDown += new System.Windows.Forms.KeyEventHandler(this.lvTask_KeyDown);
            // 
            // colHImg
            // 
            this.colHImg.Text = "";
            this.colHImg.Width = 20;
            // 
            // colHMode
            // 
            this.colHMode.Text = "方向";
            // 
            // colHTitle
            // 
            this.colHTitle.Text = "数据项名称";
            this.colHTitle.Width = 100;
            // 
            // colStatus
            // 
            this.colStatus.Text = "数据项状态";
            this.colStatus.Width = 89;
            // 
            // colHDesc
            // 
            this.colHDesc.Text = "提示信息";
            this.colHDesc.Width = 500;
            // 
            // listMsg
            // 
            this.listMsg.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2});
            this.listMsg.ContextMenuStrip = this.contextMenuStrip1;
            this.listMsg.Cursor = System.Windows.Forms.Cursors.Default;
            this.listMsg.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.listMsg.FullRowSelect = true;
            this.listMsg.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
            this.listMsg.Location = new System.Drawing.Point(0, 298);
            this.listMsg.Name = "listMsg";
            this.listMsg.Size = new System.Drawing.Size(634, 167);
            this.listMsg.SmallImageList = this.lvImgList;
            this.listMsg.TabIndex = 11;
            this.listMsg.UseCompatibleStateImageBehavior = false;
            this.listMsg.View = System.Windows.Forms.View.Details;
            // 
            // columnHeader2
            // 
            this.columnHeader2.Width = 300;
            // 
            // contextMenuStrip1
            // 
            this.contextMenuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.miExport,
            this.toolStripMenuItem1,
            this.miClear});
            this.contextMenuStrip1.Name = "contextMenuStrip1";
            this.contextMenuStrip1.Size = new System.Drawing.Size(131, 54);
            // 
            // miExport
            // 
            this.miExport.Name = "miExport";
            this.miExport.Size = new System.Drawing.Size(130, 22);
            this.miExport.Text = "导出...(&E)";
            this.miExport.Click += new System.EventHandler(this.cm_Export_Click);
            // 
            // toolStripMenuItem1
            // 
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            this.toolStripMenuItem1.Size = new System.Drawing.Size(127, 6);
            // 
            // miClear
            // 
            this.miClear.Name = "miClear";
            this.miClear.Size = new System.Drawing.Size(130, 22);
            this.miClear.Text = "清空(&C)";
            this.miClear.Click += new System.EventHandler(this.cm_Clear_Click);
            // 
            // lvImgList
            // 
            this.lvImgList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("lvImgList.ImageStream")));
            this.lvImgList.TransparentColor = System.Drawing.Color.Transparent;
            this.lvImgList.Images.SetKeyName(0, "MsgManagerButton.ico");
            this.lvImgList.Images.SetKeyName(1, "PushMsgInfo.ico");
            this.lvImgList.Images.SetKeyName(2, "PushMsgInfo.ico");
            this.lvImgList.Images.SetKeyName(3, "security_infor.ico");
            this.lvImgList.Images.SetKeyName(4, "security_import.ico");
            this.lvImgList.Images.SetKeyName(5, "security_alert.ico");
            // 
            // palTop
            // 
            this.palTop.Controls.Add(this.btnImport);
            this.palTop.Controls.Add(this.btnShowTree);
            this.palTop.Controls.Add(this.btnRefreshTskLst);
            this.palTop.Controls.Add(this.btnAuto);
            this.palTop.Dock = System.Windows.Forms.DockStyle.Top;
            this.palTop.Location = new System.Drawing.Point(0, 0);
            this.palTop.Name = "palTop";
            this.palTop.Size = new System.Drawing.Size(634, 28);
            this.palTop.TabIndex = 5;
            // 
            // btnImport
            // 
            this.btnImport.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnImport.AutoSize = true;
            this.btnImport.Location = new System.Drawing.Point(429, 1);
            this.btnImport.Name = "btnImport";
            this.btnImport.Size = new System.Drawing.Size(105, 24);
            this.btnImport.TabIndex = 8;
            this.btnImport.Text = "导入数据文件(&I)";
            this.btnImport.Click += new System.EventHandler(this.btnImport_Click);
            // 
            // btnShowTree
            // 
            this.btnShowTree.ImageIndex = 6;
            this.btnShowTree.ImageList = this.imgList;
            this.btnShowTree.Location = new System.Drawing.Point(0, 0);
            this.btnShowTree.Name = "btnShowTree";
            this.btnShowTree.Size = new System.Drawing.Size(16, 16);
            this.btnShowTree.TabIndex = 7;
            this.toolTip1.SetToolTip(this.btnShowTree, "显示或隐藏树视图");
            this.btnShowTree.Click += new System.EventHandler(this.btnShowTree_Click);
            // 
            // btnRefreshTskLst
            // 
            this.btnRefreshTskLst.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnRefreshTskLst.AutoSize = true;
            this.btnRefreshTskLst.Location = new System.Drawing.Point(332, 1);
            this.btnRefreshTskLst.Name = "btnRefreshTskLst";
            this.btnRefreshTskLst.Size = new System.Drawing.Size(91, 24);
            this.btnRefreshTskLst.TabIndex = 6;
            this.btnRefreshTskLst.Text = "刷新列表(&R)";
            this.btnRefreshTskLst.Click += new System.EventHandler(this.btnRefreshTskLst_Click);
            // 
            // btnAuto
            // 
            this.btnAuto.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnAuto.AutoSize = true;
            this.btnAuto.Location = new System.Drawing.Point(541, 1);
            this.btnAuto.Name = "btnAuto";
            this.btnAuto.Size = new System.Drawing.Size(91, 24);
            this.btnAuto.TabIndex = 6;
            this.btnAuto.Text = "数据交换(&E)";
            this.btnAuto.Click += new System.EventHandler(this.btnAuto_Click);
            this.btnAuto.EnabledChanged += new System.EventHandler(this.btnAuto_EnabledChanged);
            // 
            // palButtom
            // 
            this.palButtom.Controls.Add(this.chkShowDetail);
            this.palButtom.Controls.Add(this.chkCompressed);
            this.palButtom.Controls.Add(this.chkRequestNew);
            this.palButtom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.palButtom.Location = new System.Drawing.Point(0, 465);
            this.palButtom.Name = "palButtom";
            this.palButtom.Size = new System.Drawing.Size(634, 28);
            this.palButtom.TabIndex = 2;
            // 
            // chkShowDetail
            // 
            this.chkShowDetail.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.chkShowDetail.AutoSize = true;
            this.chkShowDetail.Location = new System.Drawing.Point(355, 8);
            this.chkShowDetail.Name = "chkShowDetail";
            this.chkShowDetail.Size = new System.Drawing.Size(132, 16);
            this.chkShowDetail.TabIndex = 10;
            this.chkShowDetail.Text = "显示上传后处理过程";
            this.chkShowDetail.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // chkCompressed
            // 
            this.chkCompressed.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.chkCompressed.Checked = true;
            this.chkCompressed.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkCompressed.Location = new System.Drawing.Point(6, 6);
            this.chkCompressed.Name = "chkCompressed";
            this.chkCompressed.Size = new System.Drawing.Size(108, 20);
            this.chkCompressed.TabIndex = 4;
            this.chkCompressed.Text = "压缩上载数据";
            this.chkCompressed.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.chkCompressed.Visible = false;
            // 
            // chkRequestNew
            // 
            this.chkRequestNew.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.chkRequestNew.AutoSize = true;
            this.chkRequestNew.Checked = true;
            this.chkRequestNew.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkRequestNew.Location = new System.Drawing.Point(497, 8);
            this.chkRequestNew.Name = "chkRequestNew";
            this.chkRequestNew.Size = new System.Drawing.Size(132, 16);
            this.chkRequestNew.TabIndex = 9;
            this.chkRequestNew.Text = "只请求最新增量数据";
            this.chkRequestNew.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.chkRequestNew.CheckedChanged += new System.EventHandler(this.chkRequestNew_CheckedChanged);
            // 
            // FrmDataExchange
            // 
            this.ClientSize = new System.Drawing.Size(856, 501);
            this.Controls.Add(this.panel3);
            this.Controls.Add(this.splitter2);
            this.Controls.Add(this.palLeft);
            this.Controls.Add(this.panel1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "FrmDataExchange";
            this.Text = "数据交换";
            this.Load += new System.EventHandler(this.frmCDXSNew_Load);
            this.Closing += new System.ComponentModel.CancelEventHandler(this.frmCDXSNew_Closing);
            this.palLeft.ResumeLayout(false);
            this.panel3.ResumeLayout(false);
            this.contextMenuStrip1.ResumeLayout(false);
            this.palTop.ResumeLayout(false);
            this.palTop.PerformLayout();
            this.palButtom.ResumeLayout(false);
            this.palButtom.PerformLayout();
            this.ResumeLayout(false);

        }
        #endregion

        #region IDataWindow 成员

        /// <summary>
        /// Title, Description and WindowIcon satisfy IDataWindow. The caption comes from
        /// ApplyUIText, and Description always returns null.
        /// </summary>
        public string Title
        {
            get { return this.Text; }
        }

        public string Description
        {
            get { return null; }
        }

        public Icon WindowIcon
        {
            get { return this.Icon; }
        }

        /// <summary>
        /// Returns true when no task exists. Returns false with a warning while the task reports it
        /// cannot close. Otherwise, while the task is working and detail display is on, the user
        /// must answer Yes before closing.
        /// </summary>
        public bool CanClose()
        {
            if (myCDXSTask == null)
                return true;
            if (myCDXSTask.CanClose == false)
            {
                // TaskTimer is stopped while the modal warning is open and started again
                // afterwards, so its ticks do not fire during the message box.
                myCDXSTask.TaskTimer.Stop();
                RetailMessageBox.ShowWarning(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0041);
                myCDXSTask.TaskTimer.Start();
                return false;
            }

            // The confirmation is asked only when chkShowDetail is checked; with details off, a
            // working task does not hold the form open here.
            if (myCDXSTask.IsWorking && this.chkShowDetail.Checked && 
                DialogResult.Yes != RetailMessageBox.ShowQuestion(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0042))
                return false;

            return true;
        }

        #endregion IDataWindow 成员

        #region Methods For Server

		/// <summary>
		/// 从总部下载数据
		/// </summary>
		public void DoExchangeForDownload()
		{
			// opType 0 makes DoExchange check every download leaf except the one whose Name equals
			// RES_STR_INFO_0140.
			this.opType = 0;
			this.DoExchange();
		}

		/// <summary>
		/// 从总部下载此店数据并启用存储
		/// </summary>
		public void DoExchangeForStocks()
		{
			// opType 1 makes DoExchange check only the download leaf named RES_STR_INFO_0140.
			this.opType = 1;
			this.DoExchange();
		}

        /// <summary>
        /// 上传数据到总部
        /// </summary>
        public void DoExchangeForUpload()
        {
            // opType 2 makes DoExchange check every upload leaf. The loop below then pumps
            // messages until the task can close, so the caller gets control back only after the
            // exchange ends; event handlers such as CDXSFinished run inside this loop.
            this.opType = 2;
            this.DoExchange();

            while (this.myCDXSTask.CanClose == false)
                Application.DoEvents();
        }

		/// <summary>
		/// Returns false when IsExistsNoFinishedVoucher reports unfinished vouchers among _items,
		/// with the resource text as the message. If that call throws, it also returns false and
		/// the exception text becomes the message.
		/// </summary>
		private bool CheckConditionForStocks(out string strMsg)
		{
			strMsg = string.Empty;
			bool result = true;
			try
			{
				if(this.myCDXSTask.IsExistsNoFinishedVoucher(this._items))
				{
					result = false;
					strMsg = UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0022;
				}
			}
			catch(Exception ex)
			{
				strMsg = ex.Message;
				result = false;
			}
			return result;
		}

        /// <summary>
        /// 开始进销存数据交互
        /// </summary>
        private void DoExchange()
        {
            string sMsg = string.Empty;
            
            // Hides the tree, the toolbar and the bottom options so the automated run gives the
            // user nothing to change.
            this.palButtom.Visible = this.palTop.Visible = this.palLeft.Visible= false;
            // Rows are cleared before the refresh, so BuildDataItemTree finds no earlier rows and
            // checks no nodes on its own.
            this.lvTask.Items.Clear();
            // A non-null sender makes the refresh call PreDataExchange instead of reusing the
            // previous blDoSync value.
            this.btnRefreshTskLst_Click(this.btnRefreshTskLst, null);

            // For a new store, BuildDataItemTree has already started the exchange during the
            // refresh, so there is nothing left to select here.
            if(bNewStore)
                return;

            // Either the prerequisites or the item load failed during the refresh, so the
            // automated run ends by closing the form.
            if (_items == null || !this.blDoSync)
            {
                this.CloseMe();
                return;
            }
            this.tvData.Refresh();

            //这段代码的作用：为了统一下载服务器数据和控制限制设备速度，开启一些数据项的增量下载。如果不限制设备，那么将没有这段代码。
            //新增店、设备初次登录、从在线切换到离线这三种情况，都需要全量下载所有的下载型数据
            //作用有两个：
            //1、将从服务器取出来的全量数据保存到数据库中，为增量传输提供基数
            //2、如果是进销存+零售的组合结构，则全量下载后，进销存模块需要将数据覆盖其他模块的数据。（如：全量下载的商品档案将覆盖其他模块的商品档案[记录多的情况下，比如上万记录]，此情况下，速度非常慢）
            //存储一定要全量下载，因为存储是全量取出来的，不存在增量；
            if (this.opType >= 0 && !this.bNewStore && !bAfterStore)
                myCDXSTask.IsRequestAll = false;

            // Branch indices follow BuildDataItemTree: Nodes[0] is the root, Nodes[0].Nodes[0] is
            // the upload branch and Nodes[0].Nodes[1] is the download branch. Setting Checked in
            // code raises AfterCheck with Action Unknown, which tvData_AfterCheck ignores, so
            // AddTaskNode is called explicitly to add each row.
            switch (this.opType)
			{
				case 0:
					foreach(TreeNode node in this.tvData.Nodes[0].Nodes[1].Nodes)
					{
						if(node.Name != UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0140)
						{
							node.Checked = true;
							this.AddTaskNode(node);
						}
					}
					break;
				// Stops at the first match, so at most one row is added for opType 1.
				case 1:
					foreach(TreeNode node in this.tvData.Nodes[0].Nodes[1].Nodes)
					{
						if(node.Name == UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0140)
						{
							node.Checked = true;
							this.AddTaskNode(node);
							break;
						}
					}
					break;
				case 2:
					foreach(TreeNode node in this.tvData.Nodes[0].Nodes[0].Nodes)
					{
						node.Checked = true;
						this.AddTaskNode(node);
					}
					break;
			}
			// Starts only when at least one row was added; an empty selection falls through to
			// CloseMe.
			if (sMsg == string.Empty && this.lvTask.Items.Count != 0)
			{
				this.StartExchange();
				return;
			}

			if (sMsg != string.Empty)
			{
				RetailMessageBox.ShowWarning(sMsg);
				if (this.myCDXSTask != null)
					this.myCDXSTask.Close();
			}

			this.CloseMe();
        }

        /// <summary>
        /// Turns a listMsg image index into the label written by the export. Indices 0 to 2 give
        /// "消息", 3 gives "成功", 4 gives "警告" and 5 gives "错误"; any other index gives an empty
        /// string. These match the six icons in lvImgList.
        /// </summary>
        string GetImageStatus(int imageIndex)
        {
            var sStatus = string.Empty;
            switch (imageIndex)
            {
                case 0: case 1: case 2:
                    sStatus = "消息";
                    break;
                case 3:
                    sStatus = "成功";
                    break;
                case 4:
                    sStatus = "警告";
                    break;
                case 5:
                    sStatus = "错误";
                    break;
            }
            return sStatus;
        }

        /// <summary>
        /// 取得数据项
        /// </summary>
        /// <returns>如果获取成功则返回true,否则返回false</returns>
        private bool LoadDataItems(bool showMsg)
        {
            var result = false;
            object dataItem = null;
            if (this.tvData.SelectedNode == null)
                this.tvData.SelectedNode = this.tvData.Nodes[0];

            dataItem = this.tvData.SelectedNode.Tag;
            this._items = this.myCDXSTask.GetAllDataItemList(showMsg);
            if (this._items != null)
            {
                this.BuildDataItemTree(this._items, dataItem);
                // Selects the first row when none is selected, giving btnImport a default target.
                if (this.lvTask.Items.Count > 0 && this.lvTask.SelectedItems.Count == 0)
                    this.lvTask.Items[0].Selected = true;

                result = true;
            }
            return result;
        }

        /// <summary>
        /// Overload that lets the task show its messages while fetching.
        /// </summary>
        private bool LoadDataItems()
        {
            return this.LoadDataItems(true);
        }

		/// <summary>
		/// 创建数据项目树形视图
		/// </summary>
		/// <param name="items"></param>
		private void BuildDataItemTree(DataItemCollection items, object SelectedItem)
        {
            this.tvData.BeginUpdate();

            // Saves the expansion state of the root, the upload branch and the download branch so
            // it can be reapplied in finally. On the first build the Load handler's root has no
            // children, so all three stay expanded.
            bool[] nExp = new bool[3] { true, true, true };
            if (this.tvData.Nodes[0].Nodes.Count > 0)
            {
                nExp[0] = this.tvData.Nodes[0].IsExpanded;
                nExp[1] = this.tvData.Nodes[0].Nodes[0].IsExpanded;
                nExp[2] = this.tvData.Nodes[0].Nodes[1].IsExpanded;
            }
            this.tvData.Nodes.Clear();
			TreeNode node;
			// The upload branch is added before the download branch, which gives them indices 0
			// and 1. DoExchange, GetInsertIndex and GetAllCheckedNodes all rely on that order.
			TreeNode ndServer = this.tvData.Nodes.Add(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0108);
			ndServer.ImageIndex = ndServer.SelectedImageIndex = 0;
			TreeNode ndExchange = ndServer.Nodes.Add(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0120);
			ndExchange.ImageIndex = ndExchange.SelectedImageIndex = 2;
			TreeNode ndDownload = ndServer.Nodes.Add(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0121);
			ndDownload.ImageIndex = ndDownload.SelectedImageIndex = 1;
			
			try
			{
				foreach(DataItemInfo itm in items)
				{
					// Disabled items are skipped. A new store keeps only storedefineinfo, compared
					// without case. The follow-up run hides storedefineinfo and items whose
					// ContentType is "true".
					if (!itm.Enabled)
						continue;
					if (this.bNewStore && itm.Name.ToLower() != "storedefineinfo")
						continue;
					if (this.bAfterStore && (itm.Name.ToLower() == "storedefineinfo" || itm.ContentType.ToLower() == "true"))
						continue;
					
					node = null ;
					switch(itm.AccessMode)
					{
						case DataItemAccessModeType.Download :
							node = ndDownload.Nodes.Add(itm.Title);
							// A download item with Size above zero and status NoNewData gets the
							// RES_STR_INFO_0122 suffix and blue text.
							if (itm.Size > 0 && itm.Status == DataItemStatusType.NoNewData)
							{
								node.Text += UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0122;
								node.ForeColor = Color.Blue;
							}
							break;
						case DataItemAccessModeType.Upload :
							// The StoreStocks upload item gets no node; it is handed to the task
							// instead and joins uploads later in StartExchange.
							if(itm.Name == C_Fix_DataItemName)
							{
                                this.myCDXSTask.StoreStocksItem = itm;
							}
							else
                                node = ndExchange.Nodes.Add(itm.Title);
							break;
					}

					if(node != null)
					{
						node.ImageIndex = node.SelectedImageIndex = 3;
						node.Tag = itm;
                        node.Name = itm.Title;
                        // New store: the storedefineinfo node is checked and its row added,
                        // chkRequestNew is unchecked to force a full download, the buttons are
                        // disabled, and StartExchange runs straight away. The break then leaves
                        // the item loop, so no other item gets a node, and finally still restores
                        // expansion.
                        if (this.bNewStore && itm.Name.ToLower() == "storedefineinfo")
						{
							// opType stays -1 when the form was opened by hand rather than through
							// a DoExchangeFor* entry point, so the information box appears only in
							// that case.
							if (this.opType == (int)-1)//only show message box without start up cmd line
								RetailMessageBox.ShowInformation(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0043);

							//If is first startup download store data, only select storedefine dataItem
							node.Checked = true;					
							this.AddNewTask(itm, false, false);
							this.chkRequestNew.Checked = false;//Download all
                            this.btnRefreshTskLst.Enabled = this.btnAuto.Enabled = this.btnImport.Enabled = false;
                            this.StartExchange();
							break;
						}

                        // A row whose Name matches this item's Id survived the rebuild, so its
                        // node is checked again. Its row is then refreshed in update mode with the
                        // task's current information. The programmatic check is ignored by
                        // AfterCheck, so no second row appears.
                        foreach (ListViewItem lvItem in this.lvTask.Items)
                        {
                            if (lvItem.Name == itm.Id)
                            {
                                node.Checked = true;                            
                                this.AddNewTask(itm, true, false);
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                if (nExp[0])
                    ndServer.Expand();

                if (nExp[1])
                    ndExchange.Expand();

                if (nExp[2])
                    ndDownload.Expand();

                // Syncs each branch checkbox from its last child: a branch ends up checked only
                // when all its children are. An empty branch has a null LastNode, which
                // ModifyTreeNodeStyle ignores.
                this.ModifyTreeNodeStyle(ndExchange.LastNode);  //添加一个控制上传的节点
                this.ModifyTreeNodeStyle(ndDownload.LastNode);  //添加一个控制下载的节点

                this.tvData.EndUpdate();
            }
        }

        /// <summary>
        /// Handles only user clicks. Programmatic changes arrive with Action Unknown and return at
        /// once, which also stops the Checked writes below from re-entering this handler. While
        /// btnAuto is disabled, the click is undone.
        /// </summary>
        private void tvData_AfterCheck(object sender, TreeViewEventArgs e)
        {
            if (e.Action == TreeViewAction.Unknown)
                return;
            
            //处理按钮不可用的情况
            if (!this.btnAuto.Enabled)
            {
                //将自身状态取反
                e.Node.Checked = !e.Node.Checked;
                return;
            }
     
            //判断是否处理存储
            if (e.Node.Checked)
            {
                // Checking the root, the upload branch or an upload leaf is refused when a row
                // already shows mode RES_STR_INFO_0139 with title RES_STR_INFO_0140. AddTaskNode
                // runs the matching check in the other direction.
                if (e.Node.Text == UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0120 || 
                    e.Node.Parent == null || e.Node.Parent.Text == UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0120)
                {
                    foreach (ListViewItem lvItem in this.lvTask.Items)
                    {
                        if (lvItem.SubItems[1].Text == UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0139 && 
                            lvItem.SubItems[2].Text == UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0140)
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0044);
                            e.Node.Checked = false;
                            return;
                        }
                    }
                }
            }

            // A branch cascades to its children, and every leaf whose state changes adds or
            // removes its own row. A leaf adds or removes just its own row.
            if(e.Node.Nodes.Count > 0)
                this.CheckAllChildNodes(e.Node, e.Node.Checked);
            else
                this.AddTaskNode(e.Node);

            // Finally propagates the new state up to the branch and root checkboxes.
            this.ModifyTreeNodeStyle(e.Node);
		}
	
        /// <summary>
        /// 根据数据节点是否被选中，确定是否在方案节点设置选中标志
        /// </summary>
        /// <param name="node"></param>
        private void ModifyTreeNodeStyle(TreeNode node)
        {
            if (node == null)
                return;

            if (node.Parent == null)
                return;

            TreeNode parent = node.Parent;
            if (!node.Checked)
            {
                if (parent.Checked)
                    parent.Checked = false;
            }
            else
            {
                bool bParentChk = true;
                foreach (TreeNode child in parent.Nodes)
                {
                    if (!child.Checked)
                    {
                        bParentChk = false;
                        break;
                    }
                }
                if (parent.Checked != bParentChk)
                    parent.Checked = bParentChk;
            }
            if (parent.Parent != null)
                ModifyTreeNodeStyle(parent);
        }

        /// <summary>
        /// 根据数据项的复选框状态添加或删除一个任务
        /// </summary>
        /// <param name="oNode"></param>
        private void AddTaskNode(TreeNode oNode)
        {
            if (oNode.Tag == null)
                return;
            DataItemInfo dataItem;
            if (oNode.Checked)
            {
                // 如果选中存储，则自动检查是否有未完成的单据
                if (oNode.Checked && oNode.Name == UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0140 && 
               oNode.Parent.Text == UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0121)
                {
                    string sMsg = string.Empty;
                    if (!this.CheckConditionForStocks(out sMsg))
                    {
                        RetailMessageBox.ShowWarning(sMsg);
                        oNode.Checked = false;
                        return;
                    }
                    else
                    {
                        foreach (ListViewItem lvItem in this.lvTask.Items)
                        {
                            if (lvItem.SubItems[1].Text == UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0138)
                            {
                                RetailMessageBox.ShowWarning(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0044);
                                oNode.Checked = false;
                                return;
                            }
                        }
                    }
                }

                dataItem = (DataItemInfo)oNode.Tag;
                this.AddNewTask(dataItem, false, false);
            }
            else
            {
                dataItem = (DataItemInfo)oNode.Tag;
                this.lvTask.Items.RemoveByKey(dataItem.Id);
            }
        }

        /// <summary>
        /// 建立一个新的任务
        /// </summary>
        /// <param name="dataItem"></param>
        /// <param name="bUpdateOnly"></param>
        /// <param name="bSelected"></param>
        private void AddNewTask(DataItemInfo dataItem, bool bUpdateOnly, bool bSelected)
        {
            if (dataItem == null)
                return;
            if (bUpdateOnly)
            {
                string message = dataItem.Message;
                // The fetched object replaces the one passed in. If its Message is empty, the
                // caller's message is copied onto it so the row text still changes.
                dataItem = this.myCDXSTask.GetDataItemInfo(dataItem);
                if (dataItem.Message == string.Empty)
                    dataItem.Message = message;
                foreach (ListViewItem item in this.lvTask.Items)
                {
                    if (item.Name == dataItem.Id)
                    {
                        string sStatus = DataItemWrapper.ParseStatus(dataItem.Status);

                        //简化显示
                        if (!this.chkShowDetail.Checked && dataItem.AccessMode == DataItemAccessModeType.Upload)
                        {
                            if (dataItem.Status == DataItemStatusType.Waiting || dataItem.Status == DataItemStatusType.OK)
                            {
                                sStatus = UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0123;
                            }
                        }

                        item.SubItems[3].Text = sStatus;
                        // A blank or whitespace-only message leaves the previous text in the
                        // message column.
                        if (dataItem.Message.Trim().Length != 0)
                            item.SubItems[4].Text = dataItem.Message;
                        item.Tag = dataItem;
                        if (bSelected)
                            item.Selected = bSelected;
                        this.lvTask.Update();
                        break;
                    }
                }
            }
            else
            {
                // Sub-items 1 to 4 line up with the mode, title, status and message columns;
                // sub-item 0 is the empty image column. The state image is 1 for downloads and 2
                // for uploads.
                ListViewItem item = new ListViewItem();
                item.Name = dataItem.Id;
                item.SubItems.Add(DataItemWrapper.ParseAccessMode(dataItem.AccessMode));
                item.SubItems.Add(dataItem.Title);
                item.SubItems.Add(DataItemWrapper.ParseStatus(dataItem.Status));
                item.SubItems.Add(dataItem.Message);
                item.StateImageIndex = (dataItem.AccessMode == DataItemAccessModeType.Download ? 1 : 2);
                item.Tag = dataItem;

                int insertIndex = this.GetInsertIndex(dataItem);
                this.lvTask.Items.Insert(insertIndex, item);
            }
        }

        /// <summary>
        /// Keeps rows in tree order with every upload ahead of every download. For an upload, it
        /// counts the checked upload siblings before the item's node. For a download, it counts all
        /// checked upload leaves plus the checked download siblings before the node. Example: two
        /// uploads checked, and download leaves A checked, B unchecked, then target C, gives index
        /// 3.
        /// </summary>
        private int GetInsertIndex  (DataItemInfo dataItem)
        {
            int insertIndex = 0;
            TreeNode parentNode = null;

            if (dataItem.AccessMode == DataItemAccessModeType.Upload)
            {
                parentNode = this.tvData.Nodes[0].Nodes[0];

                foreach (TreeNode childNode in parentNode.Nodes)
                {

                    // Tags are compared by reference, so the item must be the very object stored
                    // on its node. If no node matches, every checked sibling is counted and the
                    // row goes to the end of its group.
                    if (childNode.Tag == dataItem)
                    {
                        break;
                    }

                    if (childNode.Checked)
                    {
                        insertIndex++;
                    }
                }

            }
            else if (dataItem.AccessMode == DataItemAccessModeType.Download)
            {
                parentNode = this.tvData.Nodes[0].Nodes[0];

                foreach (TreeNode childNode in parentNode.Nodes)
                {
                    if (childNode.Checked)
                    {
                        insertIndex++;
                    }
                }
                parentNode = this.tvData.Nodes[0].Nodes[1];

                foreach (TreeNode childNode in parentNode.Nodes)
                {
                    if (childNode.Tag == dataItem)
                    {
                        break;
                    }

                    if (childNode.Checked)
                    {
                        insertIndex++;
                    }
                }                 
            }

            return insertIndex;
        }


        /// <summary>
        /// Reads the "Name" attribute of each child of node and checks the matching tree leaves.
        /// Every child must be an XmlElement for the foreach cast to succeed, and an element
        /// without a Name attribute checks nothing.
        /// </summary>
        private void CheckAllChildNodes(XmlNode node)
        {
            if (node.ChildNodes.Count == 0)
                return;
            string nodeName;
            foreach (XmlElement item in node.ChildNodes)
            {
                nodeName = Tools.GetStringAttribute(item, "Name");
                this.CheckChildNodeByName(this.tvData.Nodes[0], nodeName);
            }
        }

        /// <summary>
        /// Searches depth first and compares only leaves, by prefix. The prefix test still matches
        /// a node whose text carries the RES_STR_INFO_0122 suffix, and a name also matches longer
        /// titles that start with it.
        /// </summary>
        private void CheckChildNodeByName(TreeNode node, string nodeName)
        {
            if (nodeName == string.Empty)
                return;
            if (node == null)
                return;
            if (node.Nodes.Count > 0)
            {
                foreach (TreeNode item in node.Nodes)
                {
                    this.CheckChildNodeByName(item, nodeName);
                }
            }
            else
            {
                if (node.Text.StartsWith(nodeName))
                {
                    node.Checked = true;
                    this.AddTaskNode(node);
                }
            }
        }

        /// <summary>
        /// AddTaskNode runs only for children whose state actually changed, so a leaf that was
        /// already checked does not get a second row. Branch children have no Tag and are then
        /// recursed into.
        /// </summary>
        private void CheckAllChildNodes(TreeNode treeNode, bool nodeChecked)
        {
			bool chk;
			foreach (TreeNode node in treeNode.Nodes)
			{
				chk = node.Checked;
				node.Checked = nodeChecked;
                
                if (node.Checked != chk)
                    this.AddTaskNode(node);

				if (node.Nodes.Count > 0)
					this.CheckAllChildNodes(node, nodeChecked);
			}
		}

		private void btnShowTree_Click(object sender, EventArgs e)
		{
			// Toggles the tree panel and swaps btnShowTree between images 7 and 6.
			if (this.palLeft.Visible)
			{
				this.palLeft.Visible = false;
				this.btnShowTree.ImageIndex = 7;
			}
			else
			{
				this.palLeft.Visible = true;
				this.btnShowTree.ImageIndex = 6;
			}
		}

		private void frmCDXSNew_Load(object sender, System.EventArgs e)
		{
			// Adds a bare root so LoadDataItems has a Nodes[0] to select before the first build.
			TreeNode ndServer = this.tvData.Nodes.Add(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0108);
			ndServer.ImageIndex = 0;
            // chkRequestNew stays enabled unless the system parameter
            // IsOnlySystemCanExchangeFullData is set and the user is not an administrator.
            this.chkRequestNew.Enabled = !Tools.GetBoolSysPara("IsOnlySystemCanExchangeFullData") || SysPara.IsAdministrator();
            // Non-administrators and online stores lose the import button; the refresh button
            // moves right by the import width plus 6 to close the gap.
            if (!SysPara.IsAdministrator() || SysPara.IsOnlineStore())//门店权限节点或者在线店,找数据交换
            {
                btnImport.Visible = false;
                this.btnRefreshTskLst.Left += this.btnImport.Width + 6;
            }

			// The form is shown before the task is created and its three events are wired, so
			// those events only reach these handlers from here on.
			this.Show();
			this.myCDXSTask = new CDXSTask();
			this.myCDXSTask.CDXSMessageOutPut += new CDXSTaskMessageHandler(myCDXSTask_CDXSMessageOutPut);
			this.myCDXSTask.CDXSShowMessageBox += new CDXSTaskShowMsgHandler(myCDXSTask_CDXSShowMessageBox);
            this.myCDXSTask.CDXSFinished += new CDXSTaskFinished(myCDXSTask_CDXSFinished);

            this.fixItemInfoList = new ArrayList();

            if (this.ParentForm is IMainWindow)
                this.mainWindow = this.ParentForm as IMainWindow;
		}

		/// <summary>
		/// Logs one message and refreshes the matching row. An empty description falls back to the
		/// item's Message, and literal backslash-n and backslash-r sequences become real line
		/// breaks. An item's title is added as a bracketed prefix.
		/// </summary>
		private void myCDXSTask_CDXSMessageOutPut(DataItemInfo item, string sDesc, ImageStatus imgIndex)
		{
            string sContext = string.Empty;
            if (item != null && string.IsNullOrEmpty(sDesc))
            {
                sDesc = item.Message;
            }
            sDesc = sDesc.Replace("\\n", "\n").Replace("\\r", "\r");

            if (item != null)
                sContext = string.Format("[{0}] {1}", item.Title, sDesc);
            else
                sContext = sDesc;

            // The ImageStatus value doubles as the lvImgList index, and GetImageStatus maps the
            // same index back to a label during export.
            var lvMsg = new ListViewItem(DateTime.Now.ToString("HH:mm:ss"), (int)imgIndex);
			lvMsg.SubItems.Add(sContext);

			// Warning and Exclamation rows are red, Successed rows are dark blue, and everything
			// else keeps the default colour.
			switch (imgIndex)
			{
				case ImageStatus.Warning://警告
				case ImageStatus.Exclamation://错误
					lvMsg.ForeColor = Color.Red;
					break;
				case ImageStatus.Successed:
					lvMsg.ForeColor = Color.DarkBlue;
					break;
			}
			try
			{
				// Empty descriptions are not logged, but the item's row below is still refreshed.
				// Exceptions from adding or scrolling the entry are swallowed.
				if (!string.IsNullOrEmpty(sDesc))
				{
					this.listMsg.Items.Add(lvMsg);
					lvMsg.Selected = true;
					this.listMsg.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent);
					lvMsg.EnsureVisible();
					this.listMsg.Refresh();
				}
			}
			catch{}

            if(item != null) 
			{
				// Sets the message on the item so AddNewTask's update mode carries it into the
				// row, then clears it so later refreshes do not show it again.
				item.Message = sDesc;
				this.AddNewTask(item, true, true);
				item.Message = string.Empty;
			}
		}

		/// <summary>
		/// Error path: resets the running flag, logs the error, shows it in a box, closes the task
		/// and re-enables the buttons.
		/// </summary>
		private void myCDXSTask_CDXSShowMessageBox(string sDesc)
		{
			Tools.UpdateSetting("DataExchangeRunning", "0");
			this.myCDXSTask_CDXSMessageOutPut(null, sDesc, ImageStatus.Exclamation);
			RetailMessageBox.ShowError(this, sDesc);
			if (this.myCDXSTask != null)
				this.myCDXSTask.Close();
			this.btnAuto.Enabled = this.btnImport.Enabled = true;
		}

		private void btnRefreshTskLst_Click(object sender, System.EventArgs e)
		{
			// A positive flag means an exchange or another refresh is in progress, so this refresh
			// is refused and the flag is left as it was.
			int runFlag = Convert.ToInt32(Tools.GetSetting("DataExchangeRunning"));
			if (runFlag > 0)//如果正在数据交换，则无法进行刷新列表
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0045);
				this.btnAuto.Enabled = this.btnImport.Enabled = true;
				return;
			}
			Tools.UpdateSetting("DataExchangeRunning", "2"); //刷新数据正在进行
			
			this.btnAuto.Enabled = this.btnImport.Enabled = false;
			// When sender is null, PreDataExchange is skipped and the previous blDoSync value is
			// reused.
			if (sender != null)//IsChangeDBConnection=true时，不再执行PreDataExchange
                this.blDoSync = this.myCDXSTask.PreDataExchange();

            if (this.blDoSync)
            {
                // bNewStore must be set before LoadDataItems, because BuildDataItemTree filters
                // items by it and may start the exchange.
                this.bNewStore = Tools.GetStringSysPara("StoreId") == string.Empty;
                this.blDoSync = this.LoadDataItems();
            }

            //只是本地判断登录先决条件是否通过；如果先决条件不通过，那么实际取到的数据总是为空
            if (!blDoSync)
            {
                this.myCDXSTask.CloseNetworkConnection();
                this.Refresh();
                this.btnAuto.Enabled = this.btnImport.Enabled = true;
            }
            else if (!bNewStore)
            {
                this.Refresh();
                this.btnAuto.Enabled = this.btnImport.Enabled = true;
            }

            // The flag is reset to "0" on every path that got past the running check.
            Tools.UpdateSetting("DataExchangeRunning", "0");
		}

        /// <summary>
        /// 开始数据交互
        /// </summary>
        private void StartExchange()
        {
            // Needs a successful refresh and a loaded item list before anything is sent.
            if (!this.blDoSync || this._items == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0046);
                return;
            }

            // 如果不是请求最新增量数据,则上传所有数据项,否则仅处理有新数据的项
            if (!this.chkRequestNew.Checked && !bNewStore && !bAfterStore)
            {
                foreach (ListViewItem item in this.lvTask.Items)
                {
                    if (item.SubItems[1].Text == UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0139 && item.SubItems[3].Text != UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0124 && item.SubItems[3].Text != UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0125)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0047);
                        return;
                    }
                }
            }

            try
            {
                myCDXSTask.IsCompressed = this.chkCompressed.Checked;
                myCDXSTask.IsSecured = false;
                myCDXSTask.IsRequestAll = !this.chkRequestNew.Checked;
                myCDXSTask.ShowDetail = this.chkShowDetail.Checked;
                myCDXSTask.IsContinue = true;
                myCDXSTask.ReSet();

                // Reloads items quietly so row Tags hold current information. A new store skips
                // this, because rebuilding its tree would call StartExchange again from
                // BuildDataItemTree.
                if (!bNewStore)
                    this.LoadDataItems(false);

                // Download order follows the row order. hasUploadStore becomes true as soon as any
                // row is an upload.
                var dataItems = new ArrayList();
                var hasUploadStore = false;
                if (_items != null)
                {
                    //数据字典现在的设计使得他的保存顺序可以按顺序保存
                    //上传交互顺序以前数据字典的顺序
                    //下载交互顺序即为列表中的顺序
                    foreach (ListViewItem lvItem in this.lvTask.Items)
                    {
                        //修复2010-9-7当一次泛播中有上传和下载时
                        if (!hasUploadStore && ((DataItemInfo)lvItem.Tag).AccessMode == DataItemAccessModeType.Upload)
                            hasUploadStore = true;
                        dataItems.Add(lvItem.Tag);
                    }
                }
                if (myCDXSTask.StoreStocksItem != null)
                {
                    if (hasUploadStore)
                        dataItems.Add(myCDXSTask.StoreStocksItem);
                }

                // An empty batch is refused, the buttons come back and the running flag returns to
                // "0".
                if (dataItems.Count <= 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0048);
                    this.btnAuto.Enabled = this.btnImport.Enabled = true;
                    Tools.UpdateSetting("DataExchangeRunning", "0");
                    return;
                }

                this.btnAuto.Enabled = this.btnImport.Enabled = false;

                // A failed server version check stops the run before any request is made.
                if (!myCDXSTask.CheckServerVersion())
                    return;

                // A new store with exactly one item sends one request. The follow-up run requests
                // every item regardless of mode or status. Any other run dispatches each item by
                // mode and status below.
                if (this.bNewStore && dataItems.Count == 1)
                {
                    // 新增店第一次只做一个取门店信息的请求
                    myCDXSTask.DoRequest((DataItemInfo)dataItems[0]);
                }
                else if (bAfterStore && dataItems.Count > 0)
                {
                    //当新增店处理完第一项差异泛播后,如果还选择了其他项,则再做一次请求
                    foreach (DataItemInfo item in dataItems)
                    {
                        myCDXSTask.DoRequest(item);
                    }
                }
                else
                {
                    foreach (DataItemInfo item in dataItems)
                    {
                        // The task clears IsContinue when it cannot reach the server, which stops
                        // the loop for the remaining items.
                        if (!myCDXSTask.IsContinue)//连接不上服务器
                            break;

                        if (item.AccessMode == DataItemAccessModeType.Download)
                        {
                            // For an interactive run or a plain download, the item titled
                            // RES_STR_INFO_0140 is checked for unfinished vouchers again. On
                            // failure it logs a warning, drops the item and leaves the whole loop,
                            // so later items are not processed. The break right after Remove also
                            // keeps the enumerator from being advanced over the changed list.
                            if (this.opType < 1 && item.Title == UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0140)
                            {
                                string sMsg = string.Empty;
                                if (!this.CheckConditionForStocks(out sMsg))
                                {
                                    this.myCDXSTask_CDXSMessageOutPut(item, sMsg, ImageStatus.Warning);
                                    dataItems.Remove(item);//取消下载存储
                                    break;//break out the foreach
                                }
                            }
                            // Finished, Ready, OK, ServerLock and ServerBusy get a new request.
                            // NoNewData and WaitList go to DoWithItemInfo. Any other status is
                            // skipped.
                            switch (item.Status)
                            {
                                //正常执行下载动作
                                case DataItemStatusType.Finished:
                                case DataItemStatusType.Ready:
                                case DataItemStatusType.OK:
                                case DataItemStatusType.ServerLock:
                                case DataItemStatusType.ServerBusy:
                                    this.myCDXSTask.DoRequest(item);
                                    break;
                                //未完成的任务
                                case DataItemStatusType.NoNewData:
                                case DataItemStatusType.WaitList:
                                    this.myCDXSTask.DoWithItemInfo(item);
                                    break;
                            }

                        }
                        else if (item.AccessMode == DataItemAccessModeType.Upload)
                        {
                            // ClientBusy and Waiting uploads go to DoWaitList; every other status
                            // is uploaded.
                            switch (item.Status)
                            {
                                case DataItemStatusType.ClientBusy:
                                case DataItemStatusType.Waiting:
                                    this.myCDXSTask.DoWaitList(item);
                                    break;
                                default:
                                    this.myCDXSTask.DoUpload(item);
                                    break;
                            }
                        }
                    }
                }

                // An idle task, or a closable one with details off, is finished right away.
                // Otherwise TaskTimer is enabled and completion arrives later through the
                // CDXSFinished event.
                if (!myCDXSTask.IsWorking || (myCDXSTask.CanClose && myCDXSTask.ShowDetail == false))
                    myCDXSTask_CDXSFinished();
                else
                    myCDXSTask.TaskTimer.Enabled = true;
            }
            catch (Exception ex)
            {
                // Any exception is routed through the error-box path, and the running flag is
                // reset.
                myCDXSTask_CDXSShowMessageBox(string.Format(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0049, ex.Message));
                Tools.UpdateSetting("DataExchangeRunning", "0");
            }
        }

		private void btnAuto_Click(object sender, System.EventArgs e)
		{
			// Synchronises the time with the task before the exchange starts.
			myCDXSTask.SyncDateTime();
			this.StartExchange();
		}

		private void frmCDXSNew_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
            if (this.myCDXSTask == null)
                return;

			// Closing is cancelled whenever CanClose refuses; otherwise the task is closed along
			// with the form.
			if (this.CanClose() == false)
			{
				e.Cancel = true;
				return;
			}

			this.myCDXSTask.Close();			
		}

		private void tvData_AfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
		{
		}

		private void cm_Export_Click(object sender, System.EventArgs e)
		{
			// An empty log produces a warning and no dialog.
			if (listMsg.Items.Count == 0)
			{
				RetailMessageBox.ShowWarning(this, UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0050);
				return;
			}
			SaveFileDialog saveFileDialog = new SaveFileDialog();
			saveFileDialog.Filter = "txt files (*.txt)|*.txt|All files (*.*)|*.*";
			saveFileDialog.FilterIndex = 1;
			saveFileDialog.RestoreDirectory = true;

			if (saveFileDialog.ShowDialog() == DialogResult.OK)
			{
				try
				{
					string filename = saveFileDialog.FileName;
					// Opens in append mode with the system default encoding, so an existing file
					// keeps its content. Each line is written as "[label]time：message".
					StreamWriter sw = new StreamWriter(filename, true, Encoding.Default);
					foreach (ListViewItem lvItem in this.listMsg.Items)
					{
						sw.WriteLine("[{0}]{1}：{2}", GetImageStatus(lvItem.ImageIndex), lvItem.Text, lvItem.SubItems[1].Text);
					}
					sw.Close();
					RetailMessageBox.ShowInformation(this, UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0051);
				}
				catch (Exception exp)
				{
					RetailMessageBox.ShowError(this, string.Format(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0052, exp.Message));
				}
			}

		}

		private void cm_Clear_Click(object sender, System.EventArgs e)
		{
			listMsg.Items.Clear();
		}

		private void myCDXSTask_CDXSFinished()
		{
            // transEnd holds the count returned by DownloadBackItemStocks; a positive count is
            // reported to the user.
            int transEnd = 0;
            string sErr = string.Empty;
            // Resets the task and the running flag and re-enables the buttons before deciding what
            // comes next.
            this.myCDXSTask.ReSet();
            Tools.UpdateSetting("DataExchangeRunning", "0");
            this.btnRefreshTskLst.Enabled = this.btnAuto.Enabled = this.btnImport.Enabled = true;

            #region 处理新增门店的下载
            //如果是新增门店，则在上传结束后继续下载数据
            if (bNewStore && Tools.GetStringSysPara("StoreId") != string.Empty)
            {
                if (Tools.GetStringSysPara("StoreType") == "加盟店" ||
                    Tools.GetStringSysPara("StoreType") == "代销专柜")
                {
                    transEnd = this.myCDXSTask.DownloadBackItemStocks(ref sErr);
                    if (!string.IsNullOrEmpty(sErr))
                    {
                        RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0053, sErr));
                        this.CloseMe();
                        return;
                    }
                    else if (transEnd > 0)
                    {
                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0054, transEnd));
                    }
                }
                // Switches to follow-up mode with full requests, clears the rows and reruns the
                // download path. That call runs the refresh and StartExchange synchronously while
                // bAfterStore is true, and the two settings after it only take effect once it
                // returns.
                this.bNewStore = false;
                this.bAfterStore = true;
                myCDXSTask.IsRequestAll = true;
                this.lvTask.Items.Clear();
                // 重新启动以取得服务器数据
                //沿用下载,不用调用开启存储
                this.DoExchangeForDownload();
                this.chkRequestNew.Checked = true;
                this.bAfterStore = false;

                return;
            }
            #endregion
            // On the normal path the connection is closed first. NeedRestart together with
            // CanClose asks the user. The main window restarts only when the answer is Yes and the
            // parent is an IMainWindow; every other case clears NeedRestart.
            this.myCDXSTask.CloseNetworkConnection();
            if (myCDXSTask.NeedRestart && myCDXSTask.CanClose)//视网络情况而变化的数据项下载之后，重新启动零售终端
            {
                if (DialogResult.Yes == RetailMessageBox.ShowQuestion(this, UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0101) && this.ParentForm is IMainWindow)
                    ((IMainWindow)this.ParentForm).Restart();
                else
                    this.myCDXSTask.NeedRestart = false;
                return;
            }

            // An automated run closes when no rows remain or the user agrees; an interactive run
            // only shows an information box.
            if (this.opType >= 0)
            {
                if (this.lvTask.Items.Count == 0 || DialogResult.Yes == RetailMessageBox.ShowQuestion(this, UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0102))
                    this.CloseMe();
            }
            else
            {
                RetailMessageBox.ShowInformation(this, UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0055);
            }
        }

        /// <summary>
        /// Resets the running flag if it is set, closes the parent window's tab whose title equals
        /// this form's Text, then closes the form.
        /// </summary>
        private void CloseMe()
        {
            int runFlag = Convert.ToInt32(Tools.GetSetting("DataExchangeRunning"));
            if (runFlag > 0)//如果正在数据交换，则重置运行标志
                Tools.UpdateSetting("DataExchangeRunning", "0");

            if (this.ParentForm is IMainWindow)
                ((IMainWindow)this.ParentForm).CloseTabPage(this.Text);
            this.Close();
        }

        private void btnAuto_EnabledChanged(object sender, EventArgs e)
        {
            // btnAuto's Enabled state drives the main window's CanRestart, the other buttons, the
            // detail option and multi-select in lvTask. chkRequestNew follows it only for
            // administrators, and the cursor shows a wait cursor while btnAuto is disabled.
            this.mainWindow.CanRestart = this.btnRefreshTskLst.Enabled = this.btnImport.Enabled = this.chkShowDetail.Enabled = this.lvTask.MultiSelect = this.btnAuto.Enabled;

            if (SysPara.IsAdministrator())
                this.chkRequestNew.Enabled = this.btnAuto.Enabled;

            this.Cursor = this.btnAuto.Enabled ? bakCursor : Cursors.WaitCursor;
        }

        private void lvTask_KeyDown(object sender, KeyEventArgs e)
        {
            // Delete works only while btnAuto is enabled and at least one row is selected.
            if (btnAuto.Enabled && e.KeyCode == Keys.Delete && lvTask.SelectedItems.Count > 0)
            {
                TreeNode[] nodes = GetAllCheckedNodes();
                //将选择的第后一个元素的index - 选择的元素个数 + 1 即为选择项在列表中第一个项的索引的前一个，即删除后应该被选中的元素索引
                int lvTaskIndex = lvTask.SelectedItems[lvTask.SelectedItems.Count - 1].Index - lvTask.SelectedItems.Count + 1;
                // A selected row is removed only when a checked tree node has the same Id. Its
                // node is unchecked in code, and AfterCheck ignores that change.
                foreach (ListViewItem lvItem in lvTask.SelectedItems)
                {
                    foreach (TreeNode node in nodes)
                    {
                        if (node.Checked && ((DataItemInfo)node.Tag).Id == lvItem.Name)
                        {
                            node.Checked = false;
                            lvTask.Items.Remove(lvItem);
                        }
                    }
                }
                if (lvTask.Items.Count > 0)
                {
                    // When the removed block was at the end, the computed index equals Count and
                    // is clamped to the last row.
                    if (lvTaskIndex == lvTask.Items.Count)
                    {
                        lvTaskIndex = lvTask.Items.Count - 1;
                    }
                    // Multi-select is switched off while the new row is selected, then switched
                    // back on.
                    lvTask.MultiSelect = false;
                    lvTask.Items[lvTaskIndex].Selected = true;
                    lvTask.MultiSelect = true;
                }

                lvTask.Refresh();
            }
        }

        //得到所有(数据项)被选中了的节点
        private TreeNode[] GetAllCheckedNodes()
        {
            // Collects checked nodes two levels below the root, that is, the leaves of both
            // branches. ToArray with the root's runtime type, TreeNode, returns a typed TreeNode
            // array.
            ArrayList nodes = new ArrayList();
            foreach (TreeNode node in tvData.Nodes[0].Nodes)
            {
                foreach (TreeNode subNode in node.Nodes)
                {
                    if (subNode.Checked)
                    {
                        nodes.Add(subNode);
                    }
                }
            }
            //GetType()方法获取的是类TreeNode，转成类型Type
            //ArrayList的方法toArray(TreeNode node) 想要得到此方法的返回值，必须获取出类TreeNode的类型对象Type
            return (TreeNode[])nodes.ToArray(tvData.Nodes[0].GetType());
        }
        //只得到所有(数据项)节点
        private TreeNode[] GetAllSubNodes()
        {
            // Same walk as GetAllCheckedNodes, but it keeps every leaf whether checked or not.
            ArrayList nodes = new ArrayList();
            foreach (TreeNode node in tvData.Nodes[0].Nodes)
            {
                foreach (TreeNode subNode in node.Nodes)
                {
                    nodes.Add(subNode);
                }
            }
            //GetType()方法获取的是类TreeNode，转成类型Type
            //ArrayList的方法toArray(TreeNode node) 想要得到此方法的返回值，必须获取出类TreeNode的类型对象Type
            return (TreeNode[])nodes.ToArray(tvData.Nodes[0].GetType());
        }

        private void lvTask_SizeChanged(object sender, EventArgs e)
        {
            // The message column takes the width left after the other four columns, minus 5. With
            // the designer's widths and the default 60 for the mode column: 634 - 20 - 60 - 100 -
            // 89 - 5 = 360.
            lvTask.Columns[4].Width = lvTask.Width - lvTask.Columns[0].Width - lvTask.Columns[1].Width - lvTask.Columns[2].Width - lvTask.Columns[3].Width - 5;
        }

        private void chkRequestNew_CheckedChanged(object sender, EventArgs e)
        {
        }

        private void btnImport_Click(object sender, EventArgs e)
        {
            // A single row is selected automatically; otherwise exactly one row must already be
            // selected.
            if (lvTask.Items.Count == 1)
                lvTask.Items[0].Selected = true;
            if (this.lvTask.SelectedItems.Count < 1)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0056);
                return;
            }
            if (this.lvTask.SelectedItems.Count > 1)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0057);
                return;
            }

            DataItemInfo dataItem = (DataItemInfo)this.lvTask.SelectedItems[0].Tag;
            // Only download items can be imported, and the user must confirm before the task loads
            // the file locally.
            if (dataItem.AccessMode == DataItemAccessModeType.Upload)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0058);
                return;
            }
            if (System.Windows.Forms.DialogResult.No == RetailMessageBox.ShowQuestion(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0103))
                return;

            // The wait cursor covers the import; afterwards the cursor is set to Default rather
            // than bakCursor.
            this.Cursor = Cursors.WaitCursor;
            myCDXSTask.DoDownloadOnLocal(dataItem);
            this.Cursor = Cursors.Default;
        }

        /// <summary>
        /// Replaces the designer's texts with resource strings. It runs from the constructor before
        /// the buttons are repositioned, because the auto-sized widths depend on these texts.
        /// </summary>
        private void ApplyUIText()
        {
            this.colHMode.Text = UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FrmDataExchange_colHMode_Text;
            this.colHTitle.Text = UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FrmDataExchange_colHTitle_Text;
            this.colStatus.Text = UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FrmDataExchange_colStatus_Text;
            this.colHDesc.Text = UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FrmDataExchange_colHDesc_Text;
            this.miExport.Text = UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FrmDataExchange_miExport_Text;
            this.miClear.Text = UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FrmDataExchange_miClear_Text;
            this.btnImport.Text = UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FrmDataExchange_btnImport_Text;
            this.btnRefreshTskLst.Text = UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FrmDataExchange_btnRefreshTskLst_Text;
            this.btnAuto.Text = UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FrmDataExchange_btnAuto_Text;
            this.chkShowDetail.Text = UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FrmDataExchange_chkShowDetail_Text;
            this.chkCompressed.Text = UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FrmDataExchange_chkCompressed_Text;
            this.chkRequestNew.Text = UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FrmDataExchange_chkRequestNew_Text;
            this.Text = UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FrmDataExchange_Text;
        }

        #endregion
    }
}
