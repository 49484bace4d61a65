namespace UFIDA.Retail.PosPrint.Design.DesignObjects
{
    partial class LineDesignObject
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

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.contextMenuStripLine = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.moveFirstToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.movePreviousToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.moveNextToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.moveLastLToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.deleteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.showPropertyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.contextMenuStripLine.SuspendLayout();
            this.SuspendLayout();
            // 
            // contextMenuStripLine
            // 
            this.contextMenuStripLine.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.moveFirstToolStripMenuItem,
            this.movePreviousToolStripMenuItem,
            this.moveNextToolStripMenuItem,
            this.moveLastLToolStripMenuItem,
            this.toolStripSeparator2,
            this.deleteToolStripMenuItem,
            this.toolStripSeparator1,
            this.showPropertyToolStripMenuItem});
            this.contextMenuStripLine.Name = "contextMenuStripLine";
            this.contextMenuStripLine.Size = new System.Drawing.Size(153, 170);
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
            // showPropertyToolStripMenuItem
            // 
            this.showPropertyToolStripMenuItem.Name = "showPropertyToolStripMenuItem";
            this.showPropertyToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.showPropertyToolStripMenuItem.Text = "属性(&P)";
            this.showPropertyToolStripMenuItem.Click += new System.EventHandler(this.showPropertyToolStripMenuItem_Click);
            // 
            // LineDesignObject
            // 
            this.AllowDrop = true;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ContextMenuStrip = this.contextMenuStripLine;
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "LineDesignObject";
            this.Size = new System.Drawing.Size(290, 46);
            this.Enter += new System.EventHandler(this.LineDesignObject_Enter);
            this.DragOver += new System.Windows.Forms.DragEventHandler(this.DesignObject_DragOver);
            this.Click += new System.EventHandler(this.LineDesignObject_Click);
            this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseDown);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseMove);
            this.Leave += new System.EventHandler(this.LineDesignObject_Leave);
            this.DragDrop += new System.Windows.Forms.DragEventHandler(this.DesignObject_DragDrop);
            this.MouseUp += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseUp);
            this.DragLeave += new System.EventHandler(this.DesignObject_DragLeave);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.LineDesignObject_KeyDown);
            this.contextMenuStripLine.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.ContextMenuStrip contextMenuStripLine;
        private System.Windows.Forms.ToolStripMenuItem deleteToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripMenuItem showPropertyToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.ToolStripMenuItem moveLastLToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem moveNextToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem movePreviousToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem moveFirstToolStripMenuItem;
    }
}
