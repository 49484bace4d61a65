namespace UFIDA.Retail.RetailReceipt
{
    partial class frmInputDiscount
    {
        private System.ComponentModel.Container components = null;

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
            this.rdDiscountMoney = new System.Windows.Forms.RadioButton();
            this.rdDiscountPrice = new System.Windows.Forms.RadioButton();
            this.rdDiscountRate = new System.Windows.Forms.RadioButton();
            this.label1 = new System.Windows.Forms.Label();
            this.rdWholeDiscount = new System.Windows.Forms.RadioButton();
            this.txtMoney = new UFIDA.Retail.Components.UNumbericText();
            this.txtDiscount = new UFIDA.Retail.Components.UNumbericText();
            this.txtDiscountRate = new UFIDA.Retail.Components.UNumbericText();
            this.txtPrice = new UFIDA.Retail.Components.UNumbericText();
            this.chkSelectAll = new UFIDA.Retail.Components.ExCheckBox();
            this.btnCancel1 = new UFIDA.Retail.Components.UButton();
            this.btnOK1 = new UFIDA.Retail.Components.UButton();
            this.btnSelectAll = new UFIDA.Retail.Components.UButton();
            this.btnWholeDiscount = new UFIDA.Retail.RetailReceipt.Styles.ButtonNormal();
            this.btnDiscountMoney = new UFIDA.Retail.RetailReceipt.Styles.ButtonNormal();
            this.btnDiscountPrice = new UFIDA.Retail.RetailReceipt.Styles.ButtonNormal();
            this.btnDiscountRate = new UFIDA.Retail.RetailReceipt.Styles.ButtonNormal();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.txtMoney);
            this.MainPanel.Controls.Add(this.txtDiscount);
            this.MainPanel.Controls.Add(this.txtDiscountRate);
            this.MainPanel.Controls.Add(this.txtPrice);
            this.MainPanel.Controls.Add(this.btnWholeDiscount);
            this.MainPanel.Controls.Add(this.btnDiscountMoney);
            this.MainPanel.Controls.Add(this.btnDiscountPrice);
            this.MainPanel.Controls.Add(this.btnDiscountRate);
            this.MainPanel.Controls.Add(this.label1);
            this.MainPanel.Controls.Add(this.rdDiscountMoney);
            this.MainPanel.Controls.Add(this.rdDiscountPrice);
            this.MainPanel.Controls.Add(this.rdDiscountRate);
            this.MainPanel.Controls.Add(this.rdWholeDiscount);
            this.MainPanel.Size = new System.Drawing.Size(511, 228);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(457, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(263, 252);
            this.btnCancel.Visible = false;
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(158, 252);
            this.btnOK.Visible = false;
            // 
            // BottomPanel
            // 
            this.BottomPanel.Controls.Add(this.btnOK1);
            this.BottomPanel.Controls.Add(this.btnCancel1);
            this.BottomPanel.Controls.Add(this.btnSelectAll);
            this.BottomPanel.Location = new System.Drawing.Point(0, 256);
            this.BottomPanel.Size = new System.Drawing.Size(519, 57);
            this.BottomPanel.Controls.SetChildIndex(this.btnSelectAll, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnCancel1, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnOK1, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnOK, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnCancel, 0);
            // 
            // rdDiscountMoney
            // 
            this.rdDiscountMoney.AutoSize = true;
            this.rdDiscountMoney.Location = new System.Drawing.Point(259, 11);
            this.rdDiscountMoney.Name = "rdDiscountMoney";
            this.rdDiscountMoney.Size = new System.Drawing.Size(95, 16);
            this.rdDiscountMoney.TabIndex = 3;
            this.rdDiscountMoney.Text = "每行实销金额";
            this.rdDiscountMoney.UseVisualStyleBackColor = true;
            this.rdDiscountMoney.Visible = false;
            this.rdDiscountMoney.CheckedChanged += new System.EventHandler(this.rdDiscountType_CheckedChanged);
            // 
            // rdDiscountPrice
            // 
            this.rdDiscountPrice.AutoSize = true;
            this.rdDiscountPrice.Location = new System.Drawing.Point(185, 11);
            this.rdDiscountPrice.Name = "rdDiscountPrice";
            this.rdDiscountPrice.Size = new System.Drawing.Size(59, 16);
            this.rdDiscountPrice.TabIndex = 2;
            this.rdDiscountPrice.Text = "实销价";
            this.rdDiscountPrice.UseVisualStyleBackColor = true;
            this.rdDiscountPrice.Visible = false;
            this.rdDiscountPrice.CheckedChanged += new System.EventHandler(this.rdDiscountType_CheckedChanged);
            // 
            // rdDiscountRate
            // 
            this.rdDiscountRate.AutoSize = true;
            this.rdDiscountRate.Location = new System.Drawing.Point(101, 9);
            this.rdDiscountRate.Name = "rdDiscountRate";
            this.rdDiscountRate.Size = new System.Drawing.Size(59, 16);
            this.rdDiscountRate.TabIndex = 1;
            this.rdDiscountRate.Text = "折扣率";
            this.rdDiscountRate.UseVisualStyleBackColor = true;
            this.rdDiscountRate.Visible = false;
            this.rdDiscountRate.CheckedChanged += new System.EventHandler(this.rdDiscountType_CheckedChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.label1.Location = new System.Drawing.Point(21, 13);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(75, 14);
            this.label1.TabIndex = 12;
            this.label1.Text = "选择方式:";
            // 
            // rdWholeDiscount
            // 
            this.rdWholeDiscount.AutoSize = true;
            this.rdWholeDiscount.Location = new System.Drawing.Point(384, 9);
            this.rdWholeDiscount.Name = "rdWholeDiscount";
            this.rdWholeDiscount.Size = new System.Drawing.Size(95, 16);
            this.rdWholeDiscount.TabIndex = 14;
            this.rdWholeDiscount.Text = "整单实销金额";
            this.rdWholeDiscount.UseVisualStyleBackColor = true;
            this.rdWholeDiscount.Visible = false;
            this.rdWholeDiscount.CheckedChanged += new System.EventHandler(this.rdDiscountType_CheckedChanged);
            // 
            // txtMoney
            // 
            this.txtMoney.AllowNull = false;
            this.txtMoney.AutoCaptionWidth = false;
            this.txtMoney.BackColor = System.Drawing.Color.White;
            this.txtMoney.Caption = "本行实销金额:";
            this.txtMoney.ColSpan = 1;
            this.txtMoney.ControlValue = "0.00";
            this.txtMoney.EnableControl = "True";
            this.txtMoney.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.txtMoney.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.txtMoney.Format = "0.00";
            this.txtMoney.IsTouchPanelStyle = true;
            this.txtMoney.Location = new System.Drawing.Point(25, 171);
            this.txtMoney.MaxValue = 2147483647D;
            this.txtMoney.MinValue = -2147483648D;
            this.txtMoney.Name = "txtMoney";
            this.txtMoney.QueryValue = "0.00";
            this.txtMoney.Size = new System.Drawing.Size(441, 33);
            this.txtMoney.TabIndex = 7;
            this.txtMoney.TextBackColor = System.Drawing.Color.White;
            this.txtMoney.TextBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(140)))), ((int)(((byte)(166)))), ((int)(((byte)(201)))));
            this.txtMoney.TextColor = System.Drawing.SystemColors.WindowText;
            this.txtMoney.TextGotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(144)))), ((int)(((byte)(0)))));
            this.txtMoney.TextMaxLen = "22";
            this.txtMoney.ToolTips = "本行实销金额:";
            this.txtMoney.Leave += new System.EventHandler(this.txtMoney_Leave);
            // 
            // txtDiscount
            // 
            this.txtDiscount.AllowNull = false;
            this.txtDiscount.AutoCaptionWidth = false;
            this.txtDiscount.BackColor = System.Drawing.Color.White;
            this.txtDiscount.Caption = "实销价:";
            this.txtDiscount.ColSpan = 1;
            this.txtDiscount.ControlValue = "0.00";
            this.txtDiscount.EnableControl = "True";
            this.txtDiscount.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.txtDiscount.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.txtDiscount.Format = "0.00";
            this.txtDiscount.IsTouchPanelStyle = true;
            this.txtDiscount.Location = new System.Drawing.Point(25, 132);
            this.txtDiscount.MaxValue = 2147483647D;
            this.txtDiscount.MinValue = -2147483648D;
            this.txtDiscount.Name = "txtDiscount";
            this.txtDiscount.QueryValue = "0.00";
            this.txtDiscount.Size = new System.Drawing.Size(441, 33);
            this.txtDiscount.TabIndex = 6;
            this.txtDiscount.TextBackColor = System.Drawing.Color.White;
            this.txtDiscount.TextBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(140)))), ((int)(((byte)(166)))), ((int)(((byte)(201)))));
            this.txtDiscount.TextColor = System.Drawing.SystemColors.WindowText;
            this.txtDiscount.TextGotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(144)))), ((int)(((byte)(0)))));
            this.txtDiscount.TextMaxLen = "22";
            this.txtDiscount.ToolTips = "实销价:";
            this.txtDiscount.Leave += new System.EventHandler(this.txtDiscount_Leave);
            // 
            // txtDiscountRate
            // 
            this.txtDiscountRate.AllowNull = false;
            this.txtDiscountRate.AutoCaptionWidth = false;
            this.txtDiscountRate.BackColor = System.Drawing.Color.White;
            this.txtDiscountRate.Caption = "折扣率:";
            this.txtDiscountRate.ColSpan = 1;
            this.txtDiscountRate.ControlValue = "100.00";
            this.txtDiscountRate.EnableControl = "True";
            this.txtDiscountRate.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.txtDiscountRate.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.txtDiscountRate.Format = "0.00";
            this.txtDiscountRate.IsTouchPanelStyle = true;
            this.txtDiscountRate.Location = new System.Drawing.Point(25, 93);
            this.txtDiscountRate.MaxValue = 2147483647D;
            this.txtDiscountRate.MinValue = -2147483648D;
            this.txtDiscountRate.Name = "txtDiscountRate";
            this.txtDiscountRate.QueryValue = "100.00";
            this.txtDiscountRate.Size = new System.Drawing.Size(441, 33);
            this.txtDiscountRate.TabIndex = 5;
            this.txtDiscountRate.TextBackColor = System.Drawing.Color.White;
            this.txtDiscountRate.TextBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(140)))), ((int)(((byte)(166)))), ((int)(((byte)(201)))));
            this.txtDiscountRate.TextColor = System.Drawing.SystemColors.WindowText;
            this.txtDiscountRate.TextGotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(144)))), ((int)(((byte)(0)))));
            this.txtDiscountRate.TextMaxLen = "22";
            this.txtDiscountRate.ToolTips = "折扣率:";
            this.txtDiscountRate.Leave += new System.EventHandler(this.txtDiscountRate_Leave);
            // 
            // txtPrice
            // 
            this.txtPrice.AllowNull = false;
            this.txtPrice.AutoCaptionWidth = false;
            this.txtPrice.BackColor = System.Drawing.Color.White;
            this.txtPrice.Caption = "当前单价:";
            this.txtPrice.ColSpan = 1;
            this.txtPrice.ControlValue = "0.00";
            this.txtPrice.EnableControl = "True";
            this.txtPrice.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.txtPrice.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.txtPrice.Format = "0.00";
            this.txtPrice.IsTouchPanelStyle = true;
            this.txtPrice.Location = new System.Drawing.Point(25, 54);
            this.txtPrice.MaxValue = 2147483647D;
            this.txtPrice.MinValue = -2147483648D;
            this.txtPrice.Name = "txtPrice";
            this.txtPrice.QueryValue = "0.00";
            this.txtPrice.Size = new System.Drawing.Size(441, 33);
            this.txtPrice.TabIndex = 4;
            this.txtPrice.TabStop = false;
            this.txtPrice.TextBackColor = System.Drawing.Color.White;
            this.txtPrice.TextBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(140)))), ((int)(((byte)(166)))), ((int)(((byte)(201)))));
            this.txtPrice.TextColor = System.Drawing.SystemColors.WindowText;
            this.txtPrice.TextGotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(144)))), ((int)(((byte)(0)))));
            this.txtPrice.TextMaxLen = "22";
            this.txtPrice.ToolTips = "当前单价:";
            // 
            // chkSelectAll
            // 
            this.chkSelectAll.Caption = "适用当前所有行";
            this.chkSelectAll.ColSpan = 1;
            this.chkSelectAll.EnableControl = "True";
            this.chkSelectAll.Location = new System.Drawing.Point(22, 171);
            this.chkSelectAll.Name = "chkSelectAll";
            this.chkSelectAll.QueryValue = "False";
            this.chkSelectAll.Size = new System.Drawing.Size(110, 21);
            this.chkSelectAll.TabIndex = 8;
            this.chkSelectAll.TabStop = false;
            this.chkSelectAll.Text = "适用当前所有行";
            this.chkSelectAll.TextMaxLen = "";
            this.chkSelectAll.ToolTips = "适用当前所有行";
            this.chkSelectAll.CheckedChanged += new System.EventHandler(this.chkSelectAll_CheckedChanged);
            // 
            // btnCancel1
            // 
            this.btnCancel1.AutoSizeWithBackgroudImage = false;
            this.btnCancel1.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel1.BorderSize = 1F;
            this.btnCancel1.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnCancel1.DisabledBackgroundImage = null;
            this.btnCancel1.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnCancel1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnCancel1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnCancel1.GroupName = "";
            this.btnCancel1.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnCancel1.HightLightBackgroundImage = null;
            this.btnCancel1.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel1.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnCancel1.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnCancel1.Image = null;
            this.btnCancel1.IsHightLight = false;
            this.btnCancel1.IsLinearGradientBack = false;
            this.btnCancel1.IsRoundCorner = false;
            this.btnCancel1.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnCancel1.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnCancel1.LinearGradientScale = 1F;
            this.btnCancel1.Location = new System.Drawing.Point(388, 8);
            this.btnCancel1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnCancel1.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnCancel1.MouseDownBackgroundImage = null;
            this.btnCancel1.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnCancel1.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnCancel1.MouseEnterBackgroundImage = null;
            this.btnCancel1.Name = "btnCancel1";
            this.btnCancel1.Size = new System.Drawing.Size(80, 38);
            this.btnCancel1.TabIndex = 10;
            this.btnCancel1.Text = "取消(&C)";
            this.btnCancel1.TextImagePadding = 0;
            this.btnCancel1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnCancel1.Title = "";
            this.btnCancel1.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnCancel1.ToolTips = "";
            this.btnCancel1.VKCode = ((short)(0));
            this.btnCancel1.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK1
            // 
            this.btnOK1.AutoSizeWithBackgroudImage = false;
            this.btnOK1.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnOK1.BorderSize = 1F;
            this.btnOK1.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnOK1.DisabledBackgroundImage = null;
            this.btnOK1.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnOK1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOK1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnOK1.GroupName = "";
            this.btnOK1.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnOK1.HightLightBackgroundImage = null;
            this.btnOK1.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnOK1.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOK1.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnOK1.Image = null;
            this.btnOK1.IsHightLight = false;
            this.btnOK1.IsLinearGradientBack = false;
            this.btnOK1.IsRoundCorner = false;
            this.btnOK1.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnOK1.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnOK1.LinearGradientScale = 1F;
            this.btnOK1.Location = new System.Drawing.Point(283, 8);
            this.btnOK1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnOK1.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnOK1.MouseDownBackgroundImage = null;
            this.btnOK1.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOK1.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnOK1.MouseEnterBackgroundImage = null;
            this.btnOK1.Name = "btnOK1";
            this.btnOK1.Size = new System.Drawing.Size(80, 38);
            this.btnOK1.TabIndex = 9;
            this.btnOK1.Text = "确认(&O)";
            this.btnOK1.TextImagePadding = 0;
            this.btnOK1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnOK1.Title = "";
            this.btnOK1.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnOK1.ToolTips = "";
            this.btnOK1.VKCode = ((short)(0));
            this.btnOK1.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnSelectAll
            // 
            this.btnSelectAll.AutoSizeWithBackgroudImage = false;
            this.btnSelectAll.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnSelectAll.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnSelectAll.BorderSize = 1F;
            this.btnSelectAll.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnSelectAll.DisabledBackgroundImage = null;
            this.btnSelectAll.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnSelectAll.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnSelectAll.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnSelectAll.GroupName = "";
            this.btnSelectAll.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnSelectAll.HightLightBackgroundImage = null;
            this.btnSelectAll.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnSelectAll.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnSelectAll.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnSelectAll.Image = null;
            this.btnSelectAll.IsHightLight = false;
            this.btnSelectAll.IsLinearGradientBack = false;
            this.btnSelectAll.IsRoundCorner = false;
            this.btnSelectAll.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnSelectAll.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnSelectAll.LinearGradientScale = 1F;
            this.btnSelectAll.Location = new System.Drawing.Point(13, 9);
            this.btnSelectAll.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnSelectAll.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnSelectAll.MouseDownBackgroundImage = null;
            this.btnSelectAll.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnSelectAll.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnSelectAll.MouseEnterBackgroundImage = null;
            this.btnSelectAll.Name = "btnSelectAll";
            this.btnSelectAll.Size = new System.Drawing.Size(225, 38);
            this.btnSelectAll.TabIndex = 11;
            this.btnSelectAll.Text = "切换到适用所有行";
            this.btnSelectAll.TextImagePadding = 0;
            this.btnSelectAll.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnSelectAll.Title = "";
            this.btnSelectAll.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnSelectAll.ToolTips = "";
            this.btnSelectAll.VKCode = ((short)(0));
            this.btnSelectAll.Click += new System.EventHandler(this.btnSelectAll_Click);
            // 
            // btnWholeDiscount
            // 
            this.btnWholeDiscount.AntiAlias = true;
            this.btnWholeDiscount.Checked = false;
            this.btnWholeDiscount.DefaultBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(59)))), ((int)(((byte)(97)))), ((int)(((byte)(156)))));
            this.btnWholeDiscount.DefaultEndColor = System.Drawing.Color.AliceBlue;
            this.btnWholeDiscount.DefaultStartColor = System.Drawing.Color.White;
            this.btnWholeDiscount.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnWholeDiscount.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.btnWholeDiscount.Location = new System.Drawing.Point(374, 6);
            this.btnWholeDiscount.MouseDownEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(199)))), ((int)(((byte)(131)))));
            this.btnWholeDiscount.MouseDownStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(254)))), ((int)(((byte)(151)))), ((int)(((byte)(84)))));
            this.btnWholeDiscount.MouseEnterBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(128)))));
            this.btnWholeDiscount.MouseEnterEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(213)))), ((int)(((byte)(152)))));
            this.btnWholeDiscount.MouseEnterStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(240)))), ((int)(((byte)(197)))));
            this.btnWholeDiscount.Name = "btnWholeDiscount";
            this.btnWholeDiscount.ShowFocusRectangle = true;
            this.btnWholeDiscount.Size = new System.Drawing.Size(110, 28);
            this.btnWholeDiscount.TabIndex = 3;
            this.btnWholeDiscount.Text = "整单实销金额";
            this.btnWholeDiscount.UseVisualStyleBackColor = true;
            this.btnWholeDiscount.VKCode = ((short)(0));
            this.btnWholeDiscount.Click += new System.EventHandler(this.button4_Click);
            // 
            // btnDiscountMoney
            // 
            this.btnDiscountMoney.AntiAlias = true;
            this.btnDiscountMoney.Checked = false;
            this.btnDiscountMoney.DefaultBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(59)))), ((int)(((byte)(97)))), ((int)(((byte)(156)))));
            this.btnDiscountMoney.DefaultEndColor = System.Drawing.Color.AliceBlue;
            this.btnDiscountMoney.DefaultStartColor = System.Drawing.Color.White;
            this.btnDiscountMoney.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnDiscountMoney.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.btnDiscountMoney.Location = new System.Drawing.Point(259, 5);
            this.btnDiscountMoney.MouseDownEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(199)))), ((int)(((byte)(131)))));
            this.btnDiscountMoney.MouseDownStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(254)))), ((int)(((byte)(151)))), ((int)(((byte)(84)))));
            this.btnDiscountMoney.MouseEnterBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(128)))));
            this.btnDiscountMoney.MouseEnterEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(213)))), ((int)(((byte)(152)))));
            this.btnDiscountMoney.MouseEnterStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(240)))), ((int)(((byte)(197)))));
            this.btnDiscountMoney.Name = "btnDiscountMoney";
            this.btnDiscountMoney.ShowFocusRectangle = true;
            this.btnDiscountMoney.Size = new System.Drawing.Size(109, 28);
            this.btnDiscountMoney.TabIndex = 2;
            this.btnDiscountMoney.Text = "每行实销金额";
            this.btnDiscountMoney.UseVisualStyleBackColor = true;
            this.btnDiscountMoney.VKCode = ((short)(0));
            this.btnDiscountMoney.Click += new System.EventHandler(this.button3_Click);
            // 
            // btnDiscountPrice
            // 
            this.btnDiscountPrice.AntiAlias = true;
            this.btnDiscountPrice.Checked = false;
            this.btnDiscountPrice.DefaultBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(59)))), ((int)(((byte)(97)))), ((int)(((byte)(156)))));
            this.btnDiscountPrice.DefaultEndColor = System.Drawing.Color.AliceBlue;
            this.btnDiscountPrice.DefaultStartColor = System.Drawing.Color.White;
            this.btnDiscountPrice.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnDiscountPrice.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.btnDiscountPrice.Location = new System.Drawing.Point(173, 5);
            this.btnDiscountPrice.MouseDownEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(199)))), ((int)(((byte)(131)))));
            this.btnDiscountPrice.MouseDownStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(254)))), ((int)(((byte)(151)))), ((int)(((byte)(84)))));
            this.btnDiscountPrice.MouseEnterBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(128)))));
            this.btnDiscountPrice.MouseEnterEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(213)))), ((int)(((byte)(152)))));
            this.btnDiscountPrice.MouseEnterStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(240)))), ((int)(((byte)(197)))));
            this.btnDiscountPrice.Name = "btnDiscountPrice";
            this.btnDiscountPrice.ShowFocusRectangle = true;
            this.btnDiscountPrice.Size = new System.Drawing.Size(80, 28);
            this.btnDiscountPrice.TabIndex = 1;
            this.btnDiscountPrice.Text = "实销价";
            this.btnDiscountPrice.UseVisualStyleBackColor = true;
            this.btnDiscountPrice.VKCode = ((short)(0));
            this.btnDiscountPrice.Click += new System.EventHandler(this.button2_Click);
            // 
            // btnDiscountRate
            // 
            this.btnDiscountRate.AntiAlias = true;
            this.btnDiscountRate.Checked = false;
            this.btnDiscountRate.DefaultBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(59)))), ((int)(((byte)(97)))), ((int)(((byte)(156)))));
            this.btnDiscountRate.DefaultEndColor = System.Drawing.Color.AliceBlue;
            this.btnDiscountRate.DefaultStartColor = System.Drawing.Color.White;
            this.btnDiscountRate.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnDiscountRate.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.btnDiscountRate.Location = new System.Drawing.Point(87, 5);
            this.btnDiscountRate.MouseDownEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(199)))), ((int)(((byte)(131)))));
            this.btnDiscountRate.MouseDownStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(254)))), ((int)(((byte)(151)))), ((int)(((byte)(84)))));
            this.btnDiscountRate.MouseEnterBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(128)))));
            this.btnDiscountRate.MouseEnterEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(213)))), ((int)(((byte)(152)))));
            this.btnDiscountRate.MouseEnterStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(240)))), ((int)(((byte)(197)))));
            this.btnDiscountRate.Name = "btnDiscountRate";
            this.btnDiscountRate.ShowFocusRectangle = true;
            this.btnDiscountRate.Size = new System.Drawing.Size(80, 28);
            this.btnDiscountRate.TabIndex = 0;
            this.btnDiscountRate.Text = "折扣率";
            this.btnDiscountRate.UseVisualStyleBackColor = true;
            this.btnDiscountRate.VKCode = ((short)(0));
            this.btnDiscountRate.Click += new System.EventHandler(this.button1_Click);
            // 
            // frmInputDiscount
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.ClientSize = new System.Drawing.Size(519, 313);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmInputDiscount";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "现场折扣";
            this.Load += new System.EventHandler(this.frmInputDiscount_Load);
            this.Shown += new System.EventHandler(this.frmInputDiscount_Shown);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmInputDiscount_FormClosed);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmInputDiscount_KeyDown);
            this.MainPanel.ResumeLayout(false);
            this.MainPanel.PerformLayout();
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private UFIDA.Retail.Components.ExCheckBox chkSelectAll;
        private System.Windows.Forms.RadioButton rdDiscountMoney;
        private System.Windows.Forms.RadioButton rdDiscountPrice;
        private System.Windows.Forms.RadioButton rdDiscountRate;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.RadioButton rdWholeDiscount;
        private UFIDA.Retail.Components.UButton btnOK1;
        private UFIDA.Retail.Components.UButton btnCancel1;
        private UFIDA.Retail.Components.UNumbericText txtPrice;
        private UFIDA.Retail.Components.UNumbericText txtDiscountRate;
        private UFIDA.Retail.Components.UNumbericText txtDiscount;
        private UFIDA.Retail.Components.UNumbericText txtMoney;
        private UFIDA.Retail.RetailReceipt.Styles.ButtonNormal btnDiscountRate;
        private UFIDA.Retail.RetailReceipt.Styles.ButtonNormal btnDiscountPrice;
        private UFIDA.Retail.RetailReceipt.Styles.ButtonNormal btnDiscountMoney;
        private UFIDA.Retail.RetailReceipt.Styles.ButtonNormal btnWholeDiscount;
        private UFIDA.Retail.Components.UButton btnSelectAll;
    }
}
