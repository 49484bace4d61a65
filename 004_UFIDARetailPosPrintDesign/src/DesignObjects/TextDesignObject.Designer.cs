namespace UFIDA.Retail.PosPrint.Design.DesignObjects
{
    partial class TextDesignObject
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

        #region 组件设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.contextMenuStripText = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.moveFirstToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.movePreviousToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.moveNextToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.moveLastToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.deleteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.fontToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.对齐方式ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.PositionLeftToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.PositionMiddleToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.PositionRightToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
            this.DefineForumaToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator4 = new System.Windows.Forms.ToolStripSeparator();
            this.SetFormatToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator5 = new System.Windows.Forms.ToolStripSeparator();
            this.showPropertyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.fontDialog = new System.Windows.Forms.FontDialog();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.contextMenuStripText.SuspendLayout();
            this.SuspendLayout();
            // 
            // contextMenuStripText
            // 
            this.contextMenuStripText.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.moveFirstToolStripMenuItem,
            this.movePreviousToolStripMenuItem,
            this.moveNextToolStripMenuItem,
            this.moveLastToolStripMenuItem,
            this.toolStripSeparator1,
            this.deleteToolStripMenuItem,
            this.toolStripSeparator2,
            this.fontToolStripMenuItem,
            this.对齐方式ToolStripMenuItem,
            this.toolStripSeparator3,
            this.DefineForumaToolStripMenuItem,
            this.toolStripSeparator4,
            this.SetFormatToolStripMenuItem,
            this.toolStripSeparator5,
            this.showPropertyToolStripMenuItem});
            this.contextMenuStripText.Name = "contextMenuStripText";
            this.contextMenuStripText.Size = new System.Drawing.Size(173, 276);
            // 
            // moveFirstToolStripMenuItem
            // 
            this.moveFirstToolStripMenuItem.Name = "moveFirstToolStripMenuItem";
            this.moveFirstToolStripMenuItem.Size = new System.Drawing.Size(172, 22);
            this.moveFirstToolStripMenuItem.Text = "最前(&T)";
            this.moveFirstToolStripMenuItem.Click += new System.EventHandler(this.moveFirstToolStripMenuItem_Click);
            // 
            // movePreviousToolStripMenuItem
            // 
            this.movePreviousToolStripMenuItem.Name = "movePreviousToolStripMenuItem";
            this.movePreviousToolStripMenuItem.Size = new System.Drawing.Size(172, 22);
            this.movePreviousToolStripMenuItem.Text = "前移(&Q)";
            this.movePreviousToolStripMenuItem.Click += new System.EventHandler(this.movePreviousToolStripMenuItem_Click);
            // 
            // moveNextToolStripMenuItem
            // 
            this.moveNextToolStripMenuItem.Name = "moveNextToolStripMenuItem";
            this.moveNextToolStripMenuItem.Size = new System.Drawing.Size(172, 22);
            this.moveNextToolStripMenuItem.Text = "后移(&N)";
            this.moveNextToolStripMenuItem.Click += new System.EventHandler(this.moveNextToolStripMenuItem_Click);
            // 
            // moveLastToolStripMenuItem
            // 
            this.moveLastToolStripMenuItem.Name = "moveLastToolStripMenuItem";
            this.moveLastToolStripMenuItem.Size = new System.Drawing.Size(172, 22);
            this.moveLastToolStripMenuItem.Text = "最后(&Z)";
            this.moveLastToolStripMenuItem.Click += new System.EventHandler(this.moveLastToolStripMenuItem_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(169, 6);
            // 
            // deleteToolStripMenuItem
            // 
            this.deleteToolStripMenuItem.Name = "deleteToolStripMenuItem";
            this.deleteToolStripMenuItem.Size = new System.Drawing.Size(172, 22);
            this.deleteToolStripMenuItem.Text = "删除(&D)";
            this.deleteToolStripMenuItem.Click += new System.EventHandler(this.deleteToolStripMenuItem_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(169, 6);
            // 
            // fontToolStripMenuItem
            // 
            this.fontToolStripMenuItem.Name = "fontToolStripMenuItem";
            this.fontToolStripMenuItem.Size = new System.Drawing.Size(172, 22);
            this.fontToolStripMenuItem.Text = "字体(&F)";
            this.fontToolStripMenuItem.Click += new System.EventHandler(this.fontToolStripMenuItem_Click);
            // 
            // 对齐方式ToolStripMenuItem
            // 
            this.对齐方式ToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.PositionLeftToolStripMenuItem,
            this.PositionMiddleToolStripMenuItem,
            this.PositionRightToolStripMenuItem});
            this.对齐方式ToolStripMenuItem.Name = "对齐方式ToolStripMenuItem";
            this.对齐方式ToolStripMenuItem.Size = new System.Drawing.Size(172, 22);
            this.对齐方式ToolStripMenuItem.Text = "对齐方式(&A)";
            // 
            // PositionLeftToolStripMenuItem
            // 
            this.PositionLeftToolStripMenuItem.Name = "PositionLeftToolStripMenuItem";
            this.PositionLeftToolStripMenuItem.Size = new System.Drawing.Size(112, 22);
            this.PositionLeftToolStripMenuItem.Text = "居左(&L)";
            this.PositionLeftToolStripMenuItem.Click += new System.EventHandler(this.PositionLeftToolStripMenuItem_Click);
            // 
            // PositionMiddleToolStripMenuItem
            // 
            this.PositionMiddleToolStripMenuItem.Name = "PositionMiddleToolStripMenuItem";
            this.PositionMiddleToolStripMenuItem.Size = new System.Drawing.Size(112, 22);
            this.PositionMiddleToolStripMenuItem.Text = "居中(&M)";
            this.PositionMiddleToolStripMenuItem.Click += new System.EventHandler(this.PositionMiddleToolStripMenuItem_Click);
            // 
            // PositionRightToolStripMenuItem
            // 
            this.PositionRightToolStripMenuItem.Name = "PositionRightToolStripMenuItem";
            this.PositionRightToolStripMenuItem.Size = new System.Drawing.Size(112, 22);
            this.PositionRightToolStripMenuItem.Text = "居右(&R)";
            this.PositionRightToolStripMenuItem.Click += new System.EventHandler(this.PositionRightToolStripMenuItem_Click);
            // 
            // toolStripSeparator3
            // 
            this.toolStripSeparator3.Name = "toolStripSeparator3";
            this.toolStripSeparator3.Size = new System.Drawing.Size(169, 6);
            // 
            // DefineForumaToolStripMenuItem
            // 
            this.DefineForumaToolStripMenuItem.Name = "DefineForumaToolStripMenuItem";
            this.DefineForumaToolStripMenuItem.Size = new System.Drawing.Size(172, 22);
            this.DefineForumaToolStripMenuItem.Text = "定义公式(&E)";
            this.DefineForumaToolStripMenuItem.Click += new System.EventHandler(this.DefineForumaToolStripMenuItem_Click);
            // 
            // toolStripSeparator4
            // 
            this.toolStripSeparator4.Name = "toolStripSeparator4";
            this.toolStripSeparator4.Size = new System.Drawing.Size(169, 6);
            // 
            // SetFormatToolStripMenuItem
            // 
            this.SetFormatToolStripMenuItem.Name = "SetFormatToolStripMenuItem";
            this.SetFormatToolStripMenuItem.Size = new System.Drawing.Size(172, 22);
            this.SetFormatToolStripMenuItem.Text = "设置文本格式化(&G)";
            this.SetFormatToolStripMenuItem.Click += new System.EventHandler(this.SetFormatToolStripMenuItem_Click);
            // 
            // toolStripSeparator5
            // 
            this.toolStripSeparator5.Name = "toolStripSeparator5";
            this.toolStripSeparator5.Size = new System.Drawing.Size(169, 6);
            // 
            // showPropertyToolStripMenuItem
            // 
            this.showPropertyToolStripMenuItem.Name = "showPropertyToolStripMenuItem";
            this.showPropertyToolStripMenuItem.Size = new System.Drawing.Size(172, 22);
            this.showPropertyToolStripMenuItem.Text = "属性(&P)";
            this.showPropertyToolStripMenuItem.Click += new System.EventHandler(this.showPropertyToolStripMenuItem_Click);
            // 
            // fontDialog
            // 
            this.fontDialog.ShowApply = true;
            this.fontDialog.ShowColor = true;
            this.fontDialog.Apply += new System.EventHandler(this.fontDialog_Apply);
            // 
            // TextDesignObject
            // 
            this.AllowDrop = true;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.DarkGray;
            this.ContextMenuStrip = this.contextMenuStripText;
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "TextDesignObject";
            this.Size = new System.Drawing.Size(232, 81);
            this.DoubleClick += new System.EventHandler(this.TextDesignObject_DoubleClick);
            this.MouseLeave += new System.EventHandler(this.TextDesignObject_MouseLeave);
            this.DragOver += new System.Windows.Forms.DragEventHandler(this.DesignObject_DragOver);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseMove);
            this.Leave += new System.EventHandler(this.TextDesignObject_Leave);
            this.DragDrop += new System.Windows.Forms.DragEventHandler(this.DesignObject_DragDrop);
            this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseDown);
            this.Enter += new System.EventHandler(this.TextDesignObject_Enter);
            this.DragLeave += new System.EventHandler(this.DesignObject_DragLeave);
            this.MouseHover += new System.EventHandler(this.TextDesignObject_MouseHover);
            this.MouseUp += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseUp);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.TextDesignObject_KeyDown);
            this.contextMenuStripText.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.ContextMenuStrip contextMenuStripText;
        private System.Windows.Forms.ToolStripMenuItem movePreviousToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem moveNextToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem deleteToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.ToolStripMenuItem showPropertyToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem moveFirstToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem moveLastToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem fontToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator3;
        private System.Windows.Forms.FontDialog fontDialog;
        private System.Windows.Forms.ToolTip toolTip;
        private System.Windows.Forms.ToolStripMenuItem DefineForumaToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator4;
        private System.Windows.Forms.ToolStripMenuItem 对齐方式ToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem PositionLeftToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem PositionMiddleToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem PositionRightToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem SetFormatToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator5;
    }
}
