namespace UFIDA.Retail.RetailReceipt
{
    partial class FormIngedirent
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

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.tableLayoutPanel2 = new System.Windows.Forms.TableLayoutPanel();
            this.button3 = new UFIDA.Retail.Components.UButton();
            this.button4 = new UFIDA.Retail.Components.UButton();
            this.plPanel1 = new System.Windows.Forms.FlowLayoutPanel();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.tableLayoutPanel3 = new System.Windows.Forms.TableLayoutPanel();
            this.plPanel2 = new System.Windows.Forms.FlowLayoutPanel();
            this.tabControl1.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.tableLayoutPanel2.SuspendLayout();
            this.tabPage2.SuspendLayout();
            this.tableLayoutPanel3.SuspendLayout();
            this.SuspendLayout();
            // 
            // tabControl1
            // 
            this.tabControl1.Alignment = System.Windows.Forms.TabAlignment.Bottom;
            this.tabControl1.Controls.Add(this.tabPage1);
            this.tabControl1.Controls.Add(this.tabPage2);
            this.tabControl1.Location = new System.Drawing.Point(-6, -6);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(412, 165);
            this.tabControl1.TabIndex = 5;
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add(this.tableLayoutPanel2);
            this.tabPage1.Location = new System.Drawing.Point(4, 4);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage1.Size = new System.Drawing.Size(404, 139);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Text = "口味";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // tableLayoutPanel2
            // 
            this.tableLayoutPanel2.BackColor = System.Drawing.Color.FromArgb(234, 247, 254);
            this.tableLayoutPanel2.ColumnCount = 3;
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 44F));
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 44F));
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanel2.Controls.Add(this.button3, 0, 1);
            this.tableLayoutPanel2.Controls.Add(this.button4, 2, 1);
            this.tableLayoutPanel2.Controls.Add(this.plPanel1, 1, 0);
            this.tableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel2.Location = new System.Drawing.Point(3, 3);
            this.tableLayoutPanel2.Name = "tableLayoutPanel2";
            this.tableLayoutPanel2.RowCount = 4;
            this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 59.32203F));
            this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 40.67797F));
            this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23F));
            this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 27F));
            this.tableLayoutPanel2.Size = new System.Drawing.Size(398, 133);
            this.tableLayoutPanel2.TabIndex = 7;
            // 
            // button3
            // 
            this.button3.AutoSizeWithBackgroudImage = false;
            this.button3.BackColor = System.Drawing.Color.Transparent;
            this.button3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.button3.BorderColor = System.Drawing.SystemColors.ControlText;
            this.button3.BorderSize = 1F;
            this.button3.DialogResult = System.Windows.Forms.DialogResult.None;
            this.button3.DisabledBackgroundImage = null;
            this.button3.DisabledForeColor = System.Drawing.Color.FromArgb(173, 173, 173);
            this.button3.GroupName = "";
            this.button3.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.button3.HightLightBackgroundImage = null;
            this.button3.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.button3.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.button3.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.button3.Image = null;
            this.button3.IsHightLight = false;
            this.button3.IsLinearGradientBack = false;
            this.button3.IsRoundCorner = false;
            this.button3.LinearGradientFrontColor = System.Drawing.Color.White;
            this.button3.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.button3.LinearGradientScale = 1F;
            this.button3.Location = new System.Drawing.Point(3, 52);
            this.button3.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.button3.MouseDownBackgroundImage = null;
            this.button3.MouseDownBorderColor = System.Drawing.SystemColors.Control;
            this.button3.MouseDownFont = new System.Drawing.Font("宋体", 9F);
            this.button3.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.button3.MouseEnterBackgroundImage = null;
            this.button3.Name = "button3";
            this.tableLayoutPanel2.SetRowSpan(this.button3, 2);
            this.button3.Size = new System.Drawing.Size(38, 34);
            this.button3.TabIndex = 2;
            this.button3.TextImagePadding = 0;
            this.button3.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.button3.TextWrap = true;
            this.button3.Title = "";
            this.button3.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.button3.ToolTips = "";
            this.button3.VKCode = ((short)(0));
            // 
            // button4
            // 
            this.button4.AutoSizeWithBackgroudImage = false;
            this.button4.BorderColor = System.Drawing.SystemColors.ControlText;
            this.button4.BorderSize = 1F;
            this.button4.DialogResult = System.Windows.Forms.DialogResult.None;
            this.button4.DisabledBackgroundImage = null;
            this.button4.DisabledForeColor = System.Drawing.Color.FromArgb(173, 173, 173);
            this.button4.GroupName = "";
            this.button4.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.button4.HightLightBackgroundImage = null;
            this.button4.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.button4.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.button4.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.button4.Image = null;
            this.button4.IsHightLight = false;
            this.button4.IsLinearGradientBack = false;
            this.button4.IsRoundCorner = false;
            this.button4.LinearGradientFrontColor = System.Drawing.Color.White;
            this.button4.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.button4.LinearGradientScale = 1F;
            this.button4.Location = new System.Drawing.Point(357, 52);
            this.button4.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.button4.MouseDownBackgroundImage = null;
            this.button4.MouseDownBorderColor = System.Drawing.SystemColors.Control;
            this.button4.MouseDownFont = new System.Drawing.Font("宋体", 9F);
            this.button4.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.button4.MouseEnterBackgroundImage = null;
            this.button4.Name = "button4";
            this.tableLayoutPanel2.SetRowSpan(this.button4, 2);
            this.button4.Size = new System.Drawing.Size(38, 34);
            this.button4.TabIndex = 3;
            this.button4.TextImagePadding = 0;
            this.button4.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.button4.TextWrap = true;
            this.button4.Title = "";
            this.button4.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.button4.ToolTips = "";
            this.button4.VKCode = ((short)(0));
            // 
            // plPanel1
            // 
            this.plPanel1.BackColor = System.Drawing.Color.FromArgb(234, 247, 254);
            this.plPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.plPanel1.Location = new System.Drawing.Point(47, 3);
            this.plPanel1.Name = "plPanel1";
            this.tableLayoutPanel2.SetRowSpan(this.plPanel1, 4);
            this.plPanel1.Size = new System.Drawing.Size(304, 127);
            this.plPanel1.TabIndex = 4;
            // 
            // tabPage2
            // 
            this.tabPage2.Controls.Add(this.tableLayoutPanel3);
            this.tabPage2.Location = new System.Drawing.Point(4, 4);
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage2.Size = new System.Drawing.Size(404, 139);
            this.tabPage2.TabIndex = 1;
            this.tabPage2.Text = "加料";
            this.tabPage2.UseVisualStyleBackColor = true;
            // 
            // tableLayoutPanel3
            // 
            this.tableLayoutPanel3.BackColor = System.Drawing.Color.WhiteSmoke;
            this.tableLayoutPanel3.ColumnCount = 3;
            this.tableLayoutPanel3.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 37F));
            this.tableLayoutPanel3.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel3.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 44F));
            this.tableLayoutPanel3.Controls.Add(this.plPanel2, 0, 0);
            this.tableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel3.Location = new System.Drawing.Point(3, 3);
            this.tableLayoutPanel3.Name = "tableLayoutPanel3";
            this.tableLayoutPanel3.RowCount = 4;
            this.tableLayoutPanel3.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 64.47369F));
            this.tableLayoutPanel3.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 35.52632F));
            this.tableLayoutPanel3.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23F));
            this.tableLayoutPanel3.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 27F));
            this.tableLayoutPanel3.Size = new System.Drawing.Size(398, 133);
            this.tableLayoutPanel3.TabIndex = 8;
            // 
            // plPanel2
            // 
            this.plPanel2.BackColor = System.Drawing.Color.White;
            this.tableLayoutPanel3.SetColumnSpan(this.plPanel2, 3);
            this.plPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.plPanel2.Location = new System.Drawing.Point(3, 3);
            this.plPanel2.Name = "plPanel2";
            this.tableLayoutPanel3.SetRowSpan(this.plPanel2, 4);
            this.plPanel2.Size = new System.Drawing.Size(392, 127);
            this.plPanel2.TabIndex = 4;
            // 
            // FormIngedirent
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(234, 247, 254);
            this.ClientSize = new System.Drawing.Size(400, 136);
            this.ControlBox = false;
            this.Controls.Add(this.tabControl1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "FormIngedirent";
            this.Text = "FormIngedirent";
            this.Load += new System.EventHandler(this.FormIngedirent_Load);
            this.Activated += new System.EventHandler(this.FormIngedirent_Activated);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FormIngedirent_FormClosing);
            this.tabControl1.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            this.tableLayoutPanel2.ResumeLayout(false);
            this.tabPage2.ResumeLayout(false);
            this.tableLayoutPanel3.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.TabControl tabControl1;
        private System.Windows.Forms.TabPage tabPage1;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel2;
        private UFIDA.Retail.Components.UButton button3;
        private UFIDA.Retail.Components.UButton button4;
        private System.Windows.Forms.FlowLayoutPanel plPanel1;
        private System.Windows.Forms.TabPage tabPage2;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel3;
        private System.Windows.Forms.FlowLayoutPanel plPanel2;
    }
}
