namespace UFIDA.Retail.RetailReceipt
{
    partial class FrmItemPickerNew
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

        private void InitializeComponent()
        {
            this.panel1 = new System.Windows.Forms.Panel();
            this.palMain = new System.Windows.Forms.Panel();
            this.palItem = new System.Windows.Forms.FlowLayoutPanel();
            this.palItemType = new System.Windows.Forms.FlowLayoutPanel();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.palTop = new System.Windows.Forms.FlowLayoutPanel();
            this.palQuick = new System.Windows.Forms.Panel();
            this.btnQuick = new UFIDA.Retail.NewComponents.KeyboardButton();
            this.btnClear = new UFIDA.Retail.NewComponents.KeyboardButton();
            this.labLine1 = new System.Windows.Forms.Label();
            this.txtBoxQuick = new System.Windows.Forms.TextBox();
            this.backgroundWorker1 = new System.ComponentModel.BackgroundWorker();
            this.panel1.SuspendLayout();
            this.palMain.SuspendLayout();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.palQuick.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.palMain);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(812, 431);
            this.panel1.TabIndex = 0;
            // 
            // palMain
            // 
            this.palMain.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.palMain.Controls.Add(this.palItem);
            this.palMain.Controls.Add(this.palItemType);
            this.palMain.Controls.Add(this.splitContainer1);
            this.palMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.palMain.Location = new System.Drawing.Point(0, 0);
            this.palMain.Name = "palMain";
            this.palMain.Size = new System.Drawing.Size(812, 431);
            this.palMain.TabIndex = 3;
            // 
            // palItem
            // 
            this.palItem.AutoScroll = true;
            this.palItem.BackColor = System.Drawing.Color.WhiteSmoke;
            this.palItem.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.palItem.Dock = System.Windows.Forms.DockStyle.Fill;
            this.palItem.Location = new System.Drawing.Point(0, 104);
            this.palItem.MinimumSize = new System.Drawing.Size(2, 27);
            this.palItem.Name = "palItem";
            this.palItem.Size = new System.Drawing.Size(810, 325);
            this.palItem.TabIndex = 5;
            // 
            // palItemType
            // 
            this.palItemType.AutoScroll = true;
            this.palItemType.BackColor = System.Drawing.Color.WhiteSmoke;
            this.palItemType.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.palItemType.Dock = System.Windows.Forms.DockStyle.Top;
            this.palItemType.Location = new System.Drawing.Point(0, 52);
            this.palItemType.MinimumSize = new System.Drawing.Size(2, 27);
            this.palItemType.Name = "palItemType";
            this.palItemType.Size = new System.Drawing.Size(810, 52);
            this.palItemType.TabIndex = 4;
            // 
            // splitContainer1
            // 
            this.splitContainer1.BackColor = System.Drawing.Color.Gainsboro;
            this.splitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Top;
            this.splitContainer1.Location = new System.Drawing.Point(0, 0);
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.palTop);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.palQuick);
            this.splitContainer1.Size = new System.Drawing.Size(810, 52);
            this.splitContainer1.SplitterDistance = 160;
            this.splitContainer1.TabIndex = 3;
            // 
            // palTop
            // 
            this.palTop.BackColor = System.Drawing.Color.Gainsboro;
            this.palTop.Dock = System.Windows.Forms.DockStyle.Fill;
            this.palTop.Location = new System.Drawing.Point(0, 0);
            this.palTop.Name = "palTop";
            this.palTop.Size = new System.Drawing.Size(158, 50);
            this.palTop.TabIndex = 3;
            // 
            // palQuick
            // 
            this.palQuick.Controls.Add(this.btnQuick);
            this.palQuick.Controls.Add(this.btnClear);
            this.palQuick.Controls.Add(this.labLine1);
            this.palQuick.Controls.Add(this.txtBoxQuick);
            this.palQuick.Dock = System.Windows.Forms.DockStyle.Right;
            this.palQuick.Location = new System.Drawing.Point(158, 0);
            this.palQuick.Name = "palQuick";
            this.palQuick.Size = new System.Drawing.Size(486, 50);
            this.palQuick.TabIndex = 2;
            // 
            // btnQuick
            // 
            this.btnQuick.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.btnQuick.AntiAlias = true;
            this.btnQuick.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnQuick.Checked = false;
            this.btnQuick.DefaultBorderColor = System.Drawing.Color.FromArgb(59, 97, 156);
            this.btnQuick.DefaultEndColor = System.Drawing.Color.Navy;
            this.btnQuick.DefaultStartColor = System.Drawing.Color.Navy;
            this.btnQuick.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.btnQuick.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnQuick.ForeColor = System.Drawing.SystemColors.ActiveCaptionText;
            this.btnQuick.Location = new System.Drawing.Point(296, 8);
            this.btnQuick.MouseDownEndColor = System.Drawing.Color.FromArgb(255, 199, 131);
            this.btnQuick.MouseDownStartColor = System.Drawing.Color.FromArgb(254, 151, 84);
            this.btnQuick.MouseEnterBorderColor = System.Drawing.Color.FromArgb(0, 0, 128);
            this.btnQuick.MouseEnterEndColor = System.Drawing.Color.FromArgb(255, 213, 152);
            this.btnQuick.MouseEnterStartColor = System.Drawing.Color.FromArgb(255, 240, 197);
            this.btnQuick.Name = "btnQuick";
            this.btnQuick.ShowFocusRectangle = true;
            this.btnQuick.Size = new System.Drawing.Size(88, 35);
            this.btnQuick.TabIndex = 0;
            this.btnQuick.TabStop = false;
            this.btnQuick.Text = "定位查找";
            this.btnQuick.UseVisualStyleBackColor = true;
            this.btnQuick.VKCode = ((short)(0));
            this.btnQuick.Click += new System.EventHandler(this.btnQuick_Click);
            // 
            // btnClear
            // 
            this.btnClear.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.btnClear.AntiAlias = true;
            this.btnClear.Checked = false;
            this.btnClear.DefaultBorderColor = System.Drawing.Color.FromArgb(59, 97, 156);
            this.btnClear.DefaultEndColor = System.Drawing.Color.Navy;
            this.btnClear.DefaultStartColor = System.Drawing.Color.Navy;
            this.btnClear.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnClear.ForeColor = System.Drawing.SystemColors.ActiveCaptionText;
            this.btnClear.Location = new System.Drawing.Point(390, 8);
            this.btnClear.MouseDownEndColor = System.Drawing.Color.FromArgb(255, 199, 131);
            this.btnClear.MouseDownStartColor = System.Drawing.Color.FromArgb(254, 151, 84);
            this.btnClear.MouseEnterBorderColor = System.Drawing.Color.FromArgb(0, 0, 128);
            this.btnClear.MouseEnterEndColor = System.Drawing.Color.FromArgb(255, 213, 152);
            this.btnClear.MouseEnterStartColor = System.Drawing.Color.FromArgb(255, 240, 197);
            this.btnClear.Name = "btnClear";
            this.btnClear.ShowFocusRectangle = true;
            this.btnClear.Size = new System.Drawing.Size(88, 35);
            this.btnClear.TabIndex = 0;
            this.btnClear.TabStop = false;
            this.btnClear.Text = "关闭";
            this.btnClear.UseVisualStyleBackColor = true;
            this.btnClear.VKCode = ((short)(0));
            this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
            // 
            // labLine1
            // 
            this.labLine1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.labLine1.Location = new System.Drawing.Point(0, 0);
            this.labLine1.Name = "labLine1";
            this.labLine1.Size = new System.Drawing.Size(460, 2);
            this.labLine1.TabIndex = 19;
            // 
            // txtBoxQuick
            // 
            this.txtBoxQuick.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtBoxQuick.Font = new System.Drawing.Font("宋体", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.txtBoxQuick.Location = new System.Drawing.Point(55, 12);
            this.txtBoxQuick.Name = "txtBoxQuick";
            this.txtBoxQuick.Size = new System.Drawing.Size(235, 29);
            this.txtBoxQuick.TabIndex = 20;
            this.txtBoxQuick.Visible = false;
            this.txtBoxQuick.TextChanged += new System.EventHandler(this.txtBoxQuick_TextChanged);
            // 
            // backgroundWorker1
            // 
            this.backgroundWorker1.WorkerReportsProgress = true;
            this.backgroundWorker1.DoWork += new System.ComponentModel.DoWorkEventHandler(this.backgroundWorker1_DoWork);
            this.backgroundWorker1.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.backgroundWorker1_RunWorkerCompleted);
            this.backgroundWorker1.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.backgroundWorker1_ProgressChanged);
            // 
            // FrmItemPickerNew
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(812, 431);
            this.ControlBox = false;
            this.Controls.Add(this.panel1);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmItemPickerNew";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "商品选择器";
            this.TopMost = true;
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.FrmItemPickerNew_FormClosed);
            this.Shown += new System.EventHandler(this.FrmItemPickerNew_Shown);
            this.VisibleChanged += new System.EventHandler(this.FrmItemPickerNew_VisibleChanged);
            this.Load += new System.EventHandler(this.ItemPicker_Load);
            this.panel1.ResumeLayout(false);
            this.palMain.ResumeLayout(false);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.ResumeLayout(false);
            this.palQuick.ResumeLayout(false);
            this.palQuick.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Panel palMain;
        private System.Windows.Forms.FlowLayoutPanel palItem;
        private System.Windows.Forms.FlowLayoutPanel palItemType;
        private System.Windows.Forms.SplitContainer splitContainer1;
        private System.Windows.Forms.FlowLayoutPanel palTop;
        private System.Windows.Forms.Panel palQuick;
        private UFIDA.Retail.NewComponents.KeyboardButton btnQuick;
        private UFIDA.Retail.NewComponents.KeyboardButton btnClear;
        private System.Windows.Forms.Label labLine1;
        private System.Windows.Forms.TextBox txtBoxQuick;
        private System.ComponentModel.BackgroundWorker backgroundWorker1;
    }
}
