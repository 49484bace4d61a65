namespace UFIDA.Retail.DualView
{
    partial class FormDualView
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.ListViewItem listViewItem1 = new System.Windows.Forms.ListViewItem("门店名称", 0);
            System.Windows.Forms.ListViewItem listViewItem2 = new System.Windows.Forms.ListViewItem("促销信息", 0);
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormDualView));
            this.spControlMain = new System.Windows.Forms.SplitContainer();
            this.lvItem = new System.Windows.Forms.ListView();
            this.splitter3 = new System.Windows.Forms.Splitter();
            this.splitter2 = new System.Windows.Forms.Splitter();
            this.palMain = new System.Windows.Forms.Panel();
            this.ucMain = new UCVideoPlayer();
            this.splitter1 = new System.Windows.Forms.Splitter();
            this.ucText = new UCTextPlayer();
            this.ucRetail = new UCRetailPlayer();
            this.ucHead = new UCTextPlayer();
            this.palButton = new System.Windows.Forms.Panel();
            this.panel1 = new System.Windows.Forms.Panel();
            this.btnOk = new System.Windows.Forms.Button();
            this.btnPreview = new System.Windows.Forms.Button();
            this.contextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.MenuItemExit = new System.Windows.Forms.ToolStripMenuItem();
            this.spControlMain.Panel1.SuspendLayout();
            this.spControlMain.Panel2.SuspendLayout();
            this.spControlMain.SuspendLayout();
            this.palMain.SuspendLayout();
            this.palButton.SuspendLayout();
            this.panel1.SuspendLayout();
            this.contextMenuStrip.SuspendLayout();
            this.SuspendLayout();
            // 
            // spControlMain
            // 
            this.spControlMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.spControlMain.Location = new System.Drawing.Point(0, 0);
            this.spControlMain.Name = "spControlMain";
            this.spControlMain.Panel1.Controls.Add(this.lvItem);
            this.spControlMain.Panel1Collapsed = true;
            this.spControlMain.Panel2.AllowDrop = true;
            this.spControlMain.Panel2.Controls.Add(this.splitter3);
            this.spControlMain.Panel2.Controls.Add(this.splitter2);
            this.spControlMain.Panel2.Controls.Add(this.palMain);
            this.spControlMain.Panel2.Controls.Add(this.ucRetail);
            this.spControlMain.Panel2.Controls.Add(this.ucHead);
            this.spControlMain.Panel2.DragDrop += new System.Windows.Forms.DragEventHandler(this.splitContainer1_Panel2_DragDrop);
            this.spControlMain.Panel2.MouseDown += new System.Windows.Forms.MouseEventHandler(this.splitContainer1_Panel2_MouseDown);
            this.spControlMain.Panel2.DragEnter += new System.Windows.Forms.DragEventHandler(this.splitContainer1_Panel2_DragEnter);
            this.spControlMain.Size = new System.Drawing.Size(879, 605);
            this.spControlMain.SplitterDistance = 25;
            this.spControlMain.TabIndex = 0;
            // 
            // lvItem
            // 
            this.lvItem.AllowDrop = true;
            this.lvItem.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvItem.Items.AddRange(new System.Windows.Forms.ListViewItem[] {
            listViewItem1,
            listViewItem2});
            this.lvItem.Location = new System.Drawing.Point(0, 0);
            this.lvItem.Name = "lvItem";
            this.lvItem.Size = new System.Drawing.Size(25, 100);
            this.lvItem.TabIndex = 0;
            this.lvItem.UseCompatibleStateImageBehavior = false;
            this.lvItem.View = System.Windows.Forms.View.List;
            this.lvItem.Visible = false;
            this.lvItem.DragEnter += new System.Windows.Forms.DragEventHandler(this.lvItem_DragEnter);
            this.lvItem.ItemDrag += new System.Windows.Forms.ItemDragEventHandler(this.lvItem_ItemDrag);
            // 
            // splitter3
            // 
            this.splitter3.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(117)))), ((int)(((byte)(135)))), ((int)(((byte)(149)))));
            this.splitter3.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.splitter3.Location = new System.Drawing.Point(0, 451);
            this.splitter3.Name = "splitter3";
            this.splitter3.Size = new System.Drawing.Size(879, 2);
            this.splitter3.TabIndex = 8;
            this.splitter3.TabStop = false;
            // 
            // splitter2
            // 
            this.splitter2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(117)))), ((int)(((byte)(139)))), ((int)(((byte)(145)))));
            this.splitter2.Dock = System.Windows.Forms.DockStyle.Top;
            this.splitter2.Location = new System.Drawing.Point(0, 48);
            this.splitter2.Name = "splitter2";
            this.splitter2.Size = new System.Drawing.Size(879, 2);
            this.splitter2.TabIndex = 7;
            this.splitter2.TabStop = false;
            // 
            // palMain
            // 
            this.palMain.Controls.Add(this.ucMain);
            this.palMain.Controls.Add(this.splitter1);
            this.palMain.Controls.Add(this.ucText);
            this.palMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.palMain.Location = new System.Drawing.Point(0, 48);
            this.palMain.Name = "palMain";
            this.palMain.Size = new System.Drawing.Size(879, 405);
            this.palMain.TabIndex = 6;
            // 
            // ucMain
            // 
            this.ucMain.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(144)))), ((int)(((byte)(0)))));
            this.ucMain.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.ucMain.BorderWidth = 1;
            this.ucMain.Name = "ucMain";
            this.ucMain.DesignModel = true;
            this.ucMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ucMain.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.ucMain.IsRetail = false;
            this.ucMain.Location = new System.Drawing.Point(0, 0);
            this.ucMain.Margin = new System.Windows.Forms.Padding(0);
            this.ucMain.Size = new System.Drawing.Size(624, 405);
            this.ucMain.TabIndex = 10;
            // 
            // splitter1
            // 
            this.splitter1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(144)))), ((int)(((byte)(0)))));
            this.splitter1.Dock = System.Windows.Forms.DockStyle.Right;
            this.splitter1.Location = new System.Drawing.Point(624, 0);
            this.splitter1.Name = "splitter1";
            this.splitter1.Size = new System.Drawing.Size(2, 405);
            this.splitter1.TabIndex = 6;
            this.splitter1.TabStop = false;
            // 
            // ucText
            // 
            this.ucText.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(178)))), ((int)(((byte)(205)))), ((int)(((byte)(226)))));
            this.ucText.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(117)))), ((int)(((byte)(135)))), ((int)(((byte)(149)))));
            this.ucText.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.ucText.BorderWidth = 1;
            this.ucText.Name = "ucText";
            this.ucText.DesignModel = true;
            this.ucText.Dock = System.Windows.Forms.DockStyle.Right;
            this.ucText.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.ucText.ForeColor = System.Drawing.SystemColors.ControlText;
            this.ucText.Interval = 40;
            this.ucText.IsRetail = false;
            this.ucText.Location = new System.Drawing.Point(626, 0);
            this.ucText.Margin = new System.Windows.Forms.Padding(7, 6, 7, 6);
            this.ucText.Size = new System.Drawing.Size(253, 405);
            this.ucText.TabIndex = 8;
            // 
            // ucRetail
            // 
            this.ucRetail.BackgroundImage = global::UFIDA.Retail.DualView.Properties.Resources.welcome_bg;
            this.ucRetail.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.ucRetail.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(117)))), ((int)(((byte)(135)))), ((int)(((byte)(149)))));
            this.ucRetail.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.ucRetail.BorderWidth = 1;
            this.ucRetail.Name = "ucRetail";
            this.ucRetail.DesignModel = true;
            this.ucRetail.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.ucRetail.Font = new System.Drawing.Font("黑体", 27.75F, System.Drawing.FontStyle.Bold);
            this.ucRetail.IsRetail = false;
            this.ucRetail.Location = new System.Drawing.Point(0, 453);
            this.ucRetail.Margin = new System.Windows.Forms.Padding(7, 6, 7, 6);
            this.ucRetail.Size = new System.Drawing.Size(879, 152);
            this.ucRetail.TabIndex = 1;
            // 
            // ucHead
            // 
            this.ucHead.BackColor = System.Drawing.Color.Transparent;
            this.ucHead.BackgroundImage = global::UFIDA.Retail.DualView.Properties.Resources.headBack_bg;
            this.ucHead.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.ucHead.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(117)))), ((int)(((byte)(135)))), ((int)(((byte)(149)))));
            this.ucHead.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.ucHead.BorderWidth = 1;
            this.ucHead.Name = "ucHead";
            this.ucHead.DesignModel = true;
            this.ucHead.Dock = System.Windows.Forms.DockStyle.Top;
            this.ucHead.Font = new System.Drawing.Font("黑体", 18F, System.Drawing.FontStyle.Bold);
            this.ucHead.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(25)))), ((int)(((byte)(99)))), ((int)(((byte)(162)))));
            this.ucHead.Interval = 40;
            this.ucHead.IsRetail = false;
            this.ucHead.Location = new System.Drawing.Point(0, 0);
            this.ucHead.Margin = new System.Windows.Forms.Padding(8);
            this.ucHead.Size = new System.Drawing.Size(879, 57);
            this.ucHead.TabIndex = 0;
            // 
            // palButton
            // 
            this.palButton.Controls.Add(this.panel1);
            this.palButton.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.palButton.Location = new System.Drawing.Point(0, 605);
            this.palButton.Name = "palButton";
            this.palButton.Size = new System.Drawing.Size(879, 43);
            this.palButton.TabIndex = 1;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.btnOk);
            this.panel1.Controls.Add(this.btnPreview);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Right;
            this.panel1.Location = new System.Drawing.Point(574, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(305, 43);
            this.panel1.TabIndex = 3;
            // 
            // btnOk
            // 
            this.btnOk.Location = new System.Drawing.Point(209, 9);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(84, 28);
            this.btnOk.TabIndex = 0;
            this.btnOk.Text = "确定(&O)";
            this.btnOk.UseVisualStyleBackColor = true;
            this.btnOk.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnPreview
            // 
            this.btnPreview.Location = new System.Drawing.Point(119, 9);
            this.btnPreview.Name = "btnPreview";
            this.btnPreview.Size = new System.Drawing.Size(84, 28);
            this.btnPreview.TabIndex = 1;
            this.btnPreview.Text = "预览(&P)";
            this.btnPreview.UseVisualStyleBackColor = true;
            this.btnPreview.Click += new System.EventHandler(this.btnPreview_Click);
            // 
            // contextMenuStrip
            // 
            this.contextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.MenuItemExit});
            this.contextMenuStrip.Name = "contextMenuStrip";
            this.contextMenuStrip.Size = new System.Drawing.Size(137, 26);
            this.contextMenuStrip.Opening += new System.ComponentModel.CancelEventHandler(this.contextMenuStrip_Opening);
            // 
            // MenuItemExit
            // 
            this.MenuItemExit.Name = "MenuItemExit";
            this.MenuItemExit.Size = new System.Drawing.Size(136, 22);
            this.MenuItemExit.Text = "退出预览(&E)";
            this.MenuItemExit.Click += new System.EventHandler(this.MenuItemExit_Click);
            // 
            // FormDualView
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(879, 648);
            this.ContextMenuStrip = this.contextMenuStrip;
            this.Controls.Add(this.spControlMain);
            this.Controls.Add(this.palButton);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormDualView";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "双屏显示设置";
            this.Load += new System.EventHandler(this.FormDualView_Load);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FormDualView_FormClosing);
            this.spControlMain.Panel1.ResumeLayout(false);
            this.spControlMain.Panel2.ResumeLayout(false);
            this.spControlMain.ResumeLayout(false);
            this.palMain.ResumeLayout(false);
            this.palButton.ResumeLayout(false);
            this.panel1.ResumeLayout(false);
            this.contextMenuStrip.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        private System.Windows.Forms.SplitContainer spControlMain;
        private System.Windows.Forms.Panel palButton;
        private System.Windows.Forms.ListView lvItem;
        public UCRetailPlayer ucRetail;
        public UCTextPlayer ucHead;
        private System.Windows.Forms.Button btnPreview;
        private System.Windows.Forms.Button btnOk;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Panel palMain;
        private System.Windows.Forms.Splitter splitter1;
        private System.Windows.Forms.Splitter splitter3;
        private System.Windows.Forms.Splitter splitter2;
        private System.Windows.Forms.ContextMenuStrip contextMenuStrip;
        private System.Windows.Forms.ToolStripMenuItem MenuItemExit;
        public UCTextPlayer ucText;
        public UCVideoPlayer ucMain;
    }
}
