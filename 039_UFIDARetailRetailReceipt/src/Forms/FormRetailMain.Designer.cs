using System.Drawing;
namespace UFIDA.Retail.RetailReceipt.Forms
{
    partial class FormRetailMain
    {
        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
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
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormRetailMain));
            this.myStatus = new System.Windows.Forms.StatusStrip();
            this.staKeybord = new System.Windows.Forms.ToolStripStatusLabel();
            this.staSquad = new System.Windows.Forms.ToolStripStatusLabel();
            this.staOpertor = new System.Windows.Forms.ToolStripStatusLabel();
            this.staStoreType = new System.Windows.Forms.ToolStripStatusLabel();
            this.staPrintStatu = new System.Windows.Forms.ToolStripStatusLabel();
            this.staNetwork = new System.Windows.Forms.ToolStripStatusLabel();
            this.toolStripStatusLabel5 = new System.Windows.Forms.ToolStripStatusLabel();
            this.panelTop = new System.Windows.Forms.Panel();
            this.picTitle = new System.Windows.Forms.PictureBox();
            this.picStep5 = new System.Windows.Forms.PictureBox();
            this.picStatus = new System.Windows.Forms.PictureBox();
            this.tabMain = new Crownwood.DotNetMagic.Controls.TabControl();
            this.myMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.menuOption = new System.Windows.Forms.ToolStripMenuItem();
            this.menuHelp = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemMin = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
            this.menuClose = new System.Windows.Forms.ToolStripMenuItem();
            this.backgroundWorker1 = new System.ComponentModel.BackgroundWorker();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.timerForPic = new System.Windows.Forms.Timer(this.components);
            this.myStatus.SuspendLayout();
            this.panelTop.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picTitle)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picStep5)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picStatus)).BeginInit();
            this.myMenu.SuspendLayout();
            this.SuspendLayout();
            // 
            // myStatus
            // 
            this.myStatus.AutoSize = false;
            this.myStatus.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.staKeybord,
            this.staSquad,
            this.staOpertor,
            this.staStoreType,
            this.staPrintStatu,
            this.staNetwork,
            this.toolStripStatusLabel5});
            this.myStatus.Location = new System.Drawing.Point(0, 427);
            this.myStatus.Name = "myStatus";
            this.myStatus.Size = new System.Drawing.Size(645, 27);
            this.myStatus.SizingGrip = false;
            this.myStatus.TabIndex = 1;
            this.myStatus.Text = "statusStrip1";
            // 
            // staKeybord
            // 
            this.staKeybord.AutoSize = false;
            this.staKeybord.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staKeybord.Image = ((System.Drawing.Image)(resources.GetObject("staKeybord.Image")));
            this.staKeybord.Margin = new System.Windows.Forms.Padding(1, 2, 0, 0);
            this.staKeybord.Name = "staKeybord";
            this.staKeybord.Size = new System.Drawing.Size(130, 25);
            this.staKeybord.Text = " 显示虚拟键盘";
            this.staKeybord.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.staKeybord.Visible = false;
            // 
            // staSquad
            // 
            this.staSquad.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staSquad.Margin = new System.Windows.Forms.Padding(1, 2, 0, 0);
            this.staSquad.Name = "staSquad";
            this.staSquad.Size = new System.Drawing.Size(47, 25);
            this.staSquad.Text = "班次：";
            this.staSquad.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // staOpertor
            // 
            this.staOpertor.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staOpertor.Margin = new System.Windows.Forms.Padding(1, 2, 0, 0);
            this.staOpertor.Name = "staOpertor";
            this.staOpertor.Size = new System.Drawing.Size(59, 25);
            this.staOpertor.Text = "操作员：";
            this.staOpertor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // staStoreType
            // 
            this.staStoreType.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staStoreType.Margin = new System.Windows.Forms.Padding(1, 2, 0, 0);
            this.staStoreType.Name = "staStoreType";
            this.staStoreType.Size = new System.Drawing.Size(71, 25);
            this.staStoreType.Text = "门店类型：";
            this.staStoreType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // staPrintStatu
            // 
            this.staPrintStatu.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staPrintStatu.ForeColor = System.Drawing.Color.Blue;
            this.staPrintStatu.ImageAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.staPrintStatu.Margin = new System.Windows.Forms.Padding(1, 2, 0, 0);
            this.staPrintStatu.Name = "staPrintStatu";
            this.staPrintStatu.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.staPrintStatu.Size = new System.Drawing.Size(59, 25);
            this.staPrintStatu.Text = "打印开启";
            // 
            // staNetwork
            // 
            this.staNetwork.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staNetwork.LinkColor = System.Drawing.Color.Blue;
            this.staNetwork.Margin = new System.Windows.Forms.Padding(1, 2, 0, 0);
            this.staNetwork.Name = "staNetwork";
            this.staNetwork.Size = new System.Drawing.Size(71, 25);
            this.staNetwork.Text = "网络状况：";
            this.staNetwork.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.staNetwork.Visible = false;
            // 
            // toolStripStatusLabel5
            // 
            this.toolStripStatusLabel5.AutoToolTip = true;
            this.toolStripStatusLabel5.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.toolStripStatusLabel5.ForeColor = System.Drawing.Color.Blue;
            this.toolStripStatusLabel5.Margin = new System.Windows.Forms.Padding(1, 2, 0, 0);
            this.toolStripStatusLabel5.Name = "toolStripStatusLabel5";
            this.toolStripStatusLabel5.Size = new System.Drawing.Size(63, 25);
            this.toolStripStatusLabel5.Text = "赊销客户:";
            this.toolStripStatusLabel5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.toolStripStatusLabel5.Visible = false;
            // 
            // panelTop
            // 
            this.panelTop.BackColor = System.Drawing.SystemColors.Window;
            this.panelTop.Controls.Add(this.picTitle);
            this.panelTop.Controls.Add(this.picStep5);
            this.panelTop.Controls.Add(this.picStatus);
            this.panelTop.Dock = System.Windows.Forms.DockStyle.Top;
            this.panelTop.Location = new System.Drawing.Point(0, 0);
            this.panelTop.Name = "panelTop";
            this.panelTop.Size = new System.Drawing.Size(645, 58);
            this.panelTop.TabIndex = 2;
            // 
            // picTitle
            // 
            this.picTitle.Dock = System.Windows.Forms.DockStyle.Fill;
            this.picTitle.Image = global::UFIDA.Retail.RetailReceipt.Properties.Resources.top_bg01;
            this.picTitle.Location = new System.Drawing.Point(70, 0);
            this.picTitle.Name = "picTitle";
            this.picTitle.Size = new System.Drawing.Size(359, 58);
            this.picTitle.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picTitle.TabIndex = 12;
            this.picTitle.TabStop = false;
            this.picTitle.Paint += new System.Windows.Forms.PaintEventHandler(this.picStep5_Paint);
            // 
            // picStep5
            // 
            this.picStep5.BackColor = System.Drawing.Color.Transparent;
            this.picStep5.BackgroundImage = global::UFIDA.Retail.RetailReceipt.Properties.Resources.top_bg03;
            this.picStep5.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.picStep5.Dock = System.Windows.Forms.DockStyle.Right;
            this.picStep5.Location = new System.Drawing.Point(429, 0);
            this.picStep5.Margin = new System.Windows.Forms.Padding(0);
            this.picStep5.Name = "picStep5";
            this.picStep5.Size = new System.Drawing.Size(216, 58);
            this.picStep5.TabIndex = 11;
            this.picStep5.TabStop = false;
            // 
            // picStatus
            // 
            this.picStatus.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picStatus.Dock = System.Windows.Forms.DockStyle.Left;
            this.picStatus.Image = ((System.Drawing.Image)(resources.GetObject("picStatus.Image")));
            this.picStatus.Location = new System.Drawing.Point(0, 0);
            this.picStatus.Margin = new System.Windows.Forms.Padding(0);
            this.picStatus.Name = "picStatus";
            this.picStatus.Size = new System.Drawing.Size(70, 58);
            this.picStatus.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.picStatus.TabIndex = 1;
            this.picStatus.TabStop = false;
            this.picStatus.Tag = "Step11";
            this.picStatus.MouseLeave += new System.EventHandler(this.picStatus_MouseLeave);
            this.picStatus.MouseDown += new System.Windows.Forms.MouseEventHandler(this.picStatus_MouseDown);
            this.picStatus.MouseEnter += new System.EventHandler(this.picStep1_MouseEnter);
            // 
            // tabMain
            // 
            this.tabMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabMain.HideTabsMode = Crownwood.DotNetMagic.Controls.HideTabsModes.HideAlways;
            this.tabMain.Location = new System.Drawing.Point(0, 58);
            this.tabMain.Name = "tabMain";
            this.tabMain.OfficeDockSides = false;
            this.tabMain.ShowDropSelect = false;
            this.tabMain.Size = new System.Drawing.Size(645, 369);
            this.tabMain.TabIndex = 3;
            this.tabMain.TextTips = true;
            // 
            // myMenu
            // 
            this.myMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuOption,
            this.menuHelp,
            this.menuItemMin,
            this.toolStripMenuItem1,
            this.menuClose});
            this.myMenu.Name = "myMenu";
            this.myMenu.Size = new System.Drawing.Size(127, 98);
            // 
            // menuOption
            // 
            this.menuOption.Name = "menuOption";
            this.menuOption.Size = new System.Drawing.Size(126, 22);
            this.menuOption.Text = "设置(&O)";
            // 
            // menuHelp
            // 
            this.menuHelp.Name = "menuHelp";
            this.menuHelp.Size = new System.Drawing.Size(126, 22);
            this.menuHelp.Text = "帮助(&H)";
            // 
            // menuItemMin
            // 
            this.menuItemMin.Name = "menuItemMin";
            this.menuItemMin.Size = new System.Drawing.Size(126, 22);
            this.menuItemMin.Text = "最小化(&M)";
            // 
            // toolStripMenuItem1
            // 
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            this.toolStripMenuItem1.Size = new System.Drawing.Size(123, 6);
            // 
            // menuClose
            // 
            this.menuClose.Name = "menuClose";
            this.menuClose.Size = new System.Drawing.Size(126, 22);
            this.menuClose.Text = "关闭(&C)";
            // 
            // backgroundWorker1
            // 
            this.backgroundWorker1.WorkerReportsProgress = true;
            // 
            // timerForPic
            // 
            this.timerForPic.Interval = 300;
            this.timerForPic.Tick += new System.EventHandler(this.timerForPic_Tick);
            // 
            // FormRetailMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(645, 454);
            this.Controls.Add(this.tabMain);
            this.Controls.Add(this.panelTop);
            this.Controls.Add(this.myStatus);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "FormRetailMain";
            this.Text = "FormRetailMain";
            this.Load += new System.EventHandler(this.FormRetailMain_Load);
            this.Shown += new System.EventHandler(this.FormRetailMain_Shown);
            this.myStatus.ResumeLayout(false);
            this.myStatus.PerformLayout();
            this.panelTop.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.picTitle)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picStep5)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picStatus)).EndInit();
            this.myMenu.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.StatusStrip myStatus;
        private System.Windows.Forms.ToolStripStatusLabel staKeybord;
        private System.Windows.Forms.ToolStripStatusLabel staSquad;
        private System.Windows.Forms.ToolStripStatusLabel staOpertor;
        private System.Windows.Forms.ToolStripStatusLabel staStoreType;
        public System.Windows.Forms.ToolStripStatusLabel staPrintStatu;
        private System.Windows.Forms.ToolStripStatusLabel staNetwork;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel5;
        private System.Windows.Forms.Panel panelTop;
        public System.Windows.Forms.PictureBox picStatus;
        private System.Windows.Forms.PictureBox picStep5;
        private Crownwood.DotNetMagic.Controls.TabControl tabMain;
        private System.Windows.Forms.ContextMenuStrip myMenu;
        private System.Windows.Forms.ToolStripMenuItem menuOption;
        private System.Windows.Forms.ToolStripMenuItem menuHelp;
        private System.Windows.Forms.ToolStripMenuItem menuItemMin;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem menuClose;
        private System.ComponentModel.BackgroundWorker backgroundWorker1;
        private System.Windows.Forms.ToolTip toolTip1;
        public System.Windows.Forms.PictureBox picTitle;
        private System.Windows.Forms.Timer timerForPic;
    }
}
