namespace UFIDA.Retail.PosPrint.Design.DesignObjects
{
    partial class BarCodeDesignObject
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
            this.contextMenuStripBarCode = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.moveFirstToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.movePreviousToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.moveNextToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.moveLastLToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.deleteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.showPropertyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
            this.DefineForumaToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.contextMenuStripBarCode.SuspendLayout();
            this.SuspendLayout();
            // 
            // contextMenuStripBarCode
            // 
            this.contextMenuStripBarCode.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.moveFirstToolStripMenuItem,
            this.movePreviousToolStripMenuItem,
            this.moveNextToolStripMenuItem,
            this.moveLastLToolStripMenuItem,
            this.toolStripSeparator2,
            this.deleteToolStripMenuItem,
            this.toolStripSeparator1,
            this.DefineForumaToolStripMenuItem,
            this.toolStripSeparator3,
            this.showPropertyToolStripMenuItem});
            this.contextMenuStripBarCode.Name = "contextMenuStripBarCode";
            this.contextMenuStripBarCode.Size = new System.Drawing.Size(153, 170);
            // 
            // moveFirstToolStripMenuItem
            // 
            this.moveFirstToolStripMenuItem.Name = "moveFirstToolStripMenuItem";
            this.moveFirstToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.moveFirstToolStripMenuItem.Text = "最前(&F)";
            this.moveFirstToolStripMenuItem.Click += new System.EventHandler(this.moveFirstToolStripMenuItem_Click);
            // 
            // movePreviousToolStripMenuItem
            // 
            this.movePreviousToolStripMenuItem.Name = "movePreviousToolStripMenuItem";
            this.movePreviousToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.movePreviousToolStripMenuItem.Text = "前移(&M)";
            this.movePreviousToolStripMenuItem.Click += new System.EventHandler(this.movePreviousToolStripMenuItem_Click);
            // 
            // moveNextToolStripMenuItem
            // 
            this.moveNextToolStripMenuItem.Name = "moveNextToolStripMenuItem";
            this.moveNextToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.moveNextToolStripMenuItem.Text = "后移(&N)";
            this.moveNextToolStripMenuItem.Click += new System.EventHandler(this.moveNextToolStripMenuItem_Click);
            // 
            // moveLastLToolStripMenuItem
            // 
            this.moveLastLToolStripMenuItem.Name = "moveLastLToolStripMenuItem";
            this.moveLastLToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.moveLastLToolStripMenuItem.Text = "最后(&L)";
            this.moveLastLToolStripMenuItem.Click += new System.EventHandler(this.moveLastLToolStripMenuItem_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(149, 6);
            // 
            // deleteToolStripMenuItem
            // 
            this.deleteToolStripMenuItem.Name = "deleteToolStripMenuItem";
            this.deleteToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.deleteToolStripMenuItem.Text = "删除(&D)";
            this.deleteToolStripMenuItem.Click += new System.EventHandler(this.deleteToolStripMenuItem_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(149, 6);
            // 
            // toolStripSeparator3
            // 
            this.toolStripSeparator3.Name = "toolStripSeparator3";
            this.toolStripSeparator3.Size = new System.Drawing.Size(149, 6);
            // 
            // DefineForumaToolStripMenuItem
            // 
            this.DefineForumaToolStripMenuItem.Name = "DefineForumaToolStripMenuItem";
            this.DefineForumaToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.DefineForumaToolStripMenuItem.Text = "定义公式(&E)";
            this.DefineForumaToolStripMenuItem.Click += new System.EventHandler(this.DefineForumaToolStripMenuItem_Click);
            // 
            // showPropertyToolStripMenuItem
            // 
            this.showPropertyToolStripMenuItem.Name = "showPropertyToolStripMenuItem";
            this.showPropertyToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.showPropertyToolStripMenuItem.Text = "属性(&P)";
            this.showPropertyToolStripMenuItem.Click += new System.EventHandler(this.showPropertyToolStripMenuItem_Click);
            // 
            // BarCodeDesignObject
            // 
            this.AllowDrop = true;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.ContextMenuStrip = this.contextMenuStripBarCode;
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "BarCodeDesignObject";
            this.Size = new System.Drawing.Size(304, 111);
            this.Enter += new System.EventHandler(this.BarCodeDesignObject_Enter);
            this.DragOver += new System.Windows.Forms.DragEventHandler(this.DesignObject_DragOver);
            this.Click += new System.EventHandler(this.BarCodeDesignObject_Click);
            this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseDown);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseMove);
            this.Leave += new System.EventHandler(this.BarCodeDesignObject_Leave);
            this.DragDrop += new System.Windows.Forms.DragEventHandler(this.DesignObject_DragDrop);
            this.MouseUp += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseUp);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.BarCodeDesignObject_KeyDown);
            this.contextMenuStripBarCode.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.ContextMenuStrip contextMenuStripBarCode;
        private System.Windows.Forms.ToolStripMenuItem deleteToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripMenuItem showPropertyToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator3;
        private System.Windows.Forms.ToolStripMenuItem DefineForumaToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem moveLastLToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem moveNextToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem movePreviousToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem moveFirstToolStripMenuItem;


    }
}
