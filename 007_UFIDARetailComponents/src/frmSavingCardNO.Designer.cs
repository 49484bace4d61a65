namespace UFIDA.Retail.Components
{
    partial class frmSavingCardNO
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
        /// 设计器支持所需的方法
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmSavingCardNO));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.btnNext = new UButton();
            this.btnPri = new UButton();
            this.lblInfo3 = new System.Windows.Forms.Label();
            this.lblInfo2 = new System.Windows.Forms.Label();
            this.lblInfo = new System.Windows.Forms.Label();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.tabInPut = new Crownwood.DotNetMagic.Controls.TabControl();
            this.tabPage1 = new Crownwood.DotNetMagic.Controls.TabPage();
            this.txtSN = new ExTextBox();
            this.btnSubInput1 = new UButton();
            this.tabPage2 = new Crownwood.DotNetMagic.Controls.TabPage();
            this.txtStartSN = new ExTextBox();
            this.txtEndSN = new ExTextBox();
            this.btnSubInput2 = new UButton();
            this.dgvSN = new UDataGridView();
            this.fchrID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fchrReceiptID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fchrReceiptDetailID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fchrSCNO = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.flotAmount = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fbitCheck = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.fchrDelete = new System.Windows.Forms.DataGridViewImageColumn();
            this.fchrErrorInfo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.panel1 = new System.Windows.Forms.Panel();
            this.btnFinish = new UButton();
            this.btnQuit = new UButton();
            this.cardScanner = new UFIDA.Retail.ReadCardEquipment.CardScanner(this.components);
            this.groupBox4.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.tabInPut.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.tabPage2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvSN)).BeginInit();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBox4
            // 
            this.groupBox4.Controls.Add(this.btnNext);
            this.groupBox4.Controls.Add(this.btnPri);
            this.groupBox4.Controls.Add(this.lblInfo3);
            this.groupBox4.Controls.Add(this.lblInfo2);
            this.groupBox4.Controls.Add(this.lblInfo);
            this.groupBox4.Dock = System.Windows.Forms.DockStyle.Top;
            this.groupBox4.Location = new System.Drawing.Point(0, 0);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(619, 96);
            this.groupBox4.TabIndex = 8;
            this.groupBox4.TabStop = false;
            // 
            // btnNext
            // 
            this.btnNext.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnNext.AutoSizeWithBackgroudImage = false;
            this.btnNext.BackColor = System.Drawing.Color.Transparent;
            this.btnNext.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn;
            this.btnNext.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnNext.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnNext.BorderSize = 1F;
            this.btnNext.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnNext.DisabledBackgroundImage = null;
            this.btnNext.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnNext.GroupName = "";
            this.btnNext.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnNext.HightLightBackgroundImage = null;
            this.btnNext.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnNext.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnNext.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnNext.Image = null;
            this.btnNext.IsHightLight = false;
            this.btnNext.IsLinearGradientBack = false;
            this.btnNext.IsRoundCorner = false;
            this.btnNext.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnNext.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnNext.LinearGradientScale = 1F;
            this.btnNext.Location = new System.Drawing.Point(524, 54);
            this.btnNext.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnNext.MouseDownBackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn_a;
            this.btnNext.MouseDownFont = new System.Drawing.Font("宋体", 9F);
            this.btnNext.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.btnNext.MouseEnterBackgroundImage = null;
            this.btnNext.Name = "btnNext";
            this.btnNext.Size = new System.Drawing.Size(92, 37);
            this.btnNext.TabIndex = 10;
            this.btnNext.Text = "下一行(&N)";
            this.btnNext.TextImagePadding = 0;
            this.btnNext.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnNext.TextWrap = true;
            this.btnNext.Title = "";
            this.btnNext.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnNext.ToolTips = "";
            this.btnNext.VKCode = 0;
            this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
            // 
            // btnPri
            // 
            this.btnPri.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnPri.AutoSizeWithBackgroudImage = false;
            this.btnPri.BackColor = System.Drawing.Color.Transparent;
            this.btnPri.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn;
            this.btnPri.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnPri.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnPri.BorderSize = 1F;
            this.btnPri.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnPri.DisabledBackgroundImage = null;
            this.btnPri.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnPri.GroupName = "";
            this.btnPri.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnPri.HightLightBackgroundImage = null;
            this.btnPri.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnPri.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnPri.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnPri.Image = null;
            this.btnPri.IsHightLight = false;
            this.btnPri.IsLinearGradientBack = false;
            this.btnPri.IsRoundCorner = false;
            this.btnPri.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnPri.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnPri.LinearGradientScale = 1F;
            this.btnPri.Location = new System.Drawing.Point(524, 12);
            this.btnPri.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnPri.MouseDownBackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn_a;
            this.btnPri.MouseDownFont = new System.Drawing.Font("宋体", 9F);
            this.btnPri.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.btnPri.MouseEnterBackgroundImage = null;
            this.btnPri.Name = "btnPri";
            this.btnPri.Size = new System.Drawing.Size(92, 37);
            this.btnPri.TabIndex = 9;
            this.btnPri.Text = "上一行(&P)";
            this.btnPri.TextImagePadding = 0;
            this.btnPri.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnPri.TextWrap = true;
            this.btnPri.Title = "";
            this.btnPri.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnPri.ToolTips = "";
            this.btnPri.VKCode = 0;
            this.btnPri.Click += new System.EventHandler(this.btnPri_Click);
            // 
            // lblInfo3
            // 
            this.lblInfo3.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Right)));
            this.lblInfo3.Font = new System.Drawing.Font("宋体", 9F);
            this.lblInfo3.Location = new System.Drawing.Point(16, 69);
            this.lblInfo3.Name = "lblInfo3";
            this.lblInfo3.Size = new System.Drawing.Size(495, 12);
            this.lblInfo3.TabIndex = 0;
            this.lblInfo3.Text = "电脑\r\n\r\n";
            // 
            // lblInfo2
            // 
            this.lblInfo2.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Right)));
            this.lblInfo2.Font = new System.Drawing.Font("宋体", 9F);
            this.lblInfo2.Location = new System.Drawing.Point(16, 45);
            this.lblInfo2.Name = "lblInfo2";
            this.lblInfo2.Size = new System.Drawing.Size(495, 12);
            this.lblInfo2.TabIndex = 0;
            this.lblInfo2.Text = "电脑\r\n\r\n";
            // 
            // lblInfo
            // 
            this.lblInfo.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Right)));
            this.lblInfo.Font = new System.Drawing.Font("宋体", 9F);
            this.lblInfo.Location = new System.Drawing.Point(16, 21);
            this.lblInfo.Name = "lblInfo";
            this.lblInfo.Size = new System.Drawing.Size(495, 12);
            this.lblInfo.TabIndex = 0;
            this.lblInfo.Text = "电脑\r\n\r\n";
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.tabInPut);
            this.groupBox2.Controls.Add(this.dgvSN);
            this.groupBox2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.groupBox2.Location = new System.Drawing.Point(0, 96);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Padding = new System.Windows.Forms.Padding(0);
            this.groupBox2.Size = new System.Drawing.Size(619, 358);
            this.groupBox2.TabIndex = 0;
            this.groupBox2.TabStop = false;
            // 
            // tabInPut
            // 
            this.tabInPut.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.tabInPut.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            this.tabInPut.Customize = false;
            this.tabInPut.HotTextColor = System.Drawing.SystemColors.ControlText;
            this.tabInPut.Location = new System.Drawing.Point(3, 9);
            this.tabInPut.Multiline = true;
            this.tabInPut.Name = "tabInPut";
            this.tabInPut.OfficeDockSides = false;
            this.tabInPut.ShowCloseButton = false;
            this.tabInPut.ShowTabPageClose = true;
            this.tabInPut.Size = new System.Drawing.Size(613, 84);
            this.tabInPut.Style = ((Crownwood.DotNetMagic.Common.VisualStyle)(3));
            this.tabInPut.TabIndex = 1;
            this.tabInPut.TabPages.AddRange(new Crownwood.DotNetMagic.Controls.TabPage[] {
            this.tabPage1,
            this.tabPage2});
            this.tabInPut.SelectedIndex = 1;
            this.tabInPut.TextTips = true;
            this.tabInPut.SelectionChanged += new Crownwood.DotNetMagic.Controls.SelectTabHandler(this.tabInPut_Selected);
            // 
            // tabPage1
            // 
            this.tabPage1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            this.tabPage1.Controls.Add(this.txtSN);
            this.tabPage1.Controls.Add(this.btnSubInput1);
            this.tabPage1.ImageList = ((System.Collections.Generic.List<System.Drawing.Image>)(resources.GetObject("tabPage1.ImageList")));
            this.tabPage1.InactiveBackColor = System.Drawing.Color.Empty;
            this.tabPage1.InactiveTextBackColor = System.Drawing.Color.Empty;
            this.tabPage1.InactiveTextColor = System.Drawing.Color.Empty;
            this.tabPage1.ISDeskPage = false;
            this.tabPage1.Location = new System.Drawing.Point(0, 35);
            this.tabPage1.MOUSEMove = false;
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage1.SelectBackColor = System.Drawing.Color.Empty;
            this.tabPage1.Selected = false;
            this.tabPage1.SelectTextBackColor = System.Drawing.Color.Empty;
            this.tabPage1.SelectTextColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.tabPage1.Size = new System.Drawing.Size(613, 49);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Title = "单条录入";
            this.tabPage1.ToolTip = "Page";
            // 
            // txtSN
            // 
            this.txtSN.AllowChars = "";
            this.txtSN.AllowSpace = false;
            this.txtSN.AutoCaptionWidth = true;
            this.txtSN.AutoTitleWidth = "True";
            this.txtSN.BackText = null;
            this.txtSN.Caption = "录入卡号：";
            this.txtSN.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtSN.ColSpan = 1;
            this.txtSN.DenyChars = "";
            this.txtSN.EnableControl = "True";
            this.txtSN.Font = new System.Drawing.Font("宋体", 9F);
            this.txtSN.InincludedSQL = "";
            this.txtSN.Location = new System.Drawing.Point(10, 14);
            this.txtSN.MaxReadLength = 3;
            this.txtSN.Name = "txtSN";
            this.txtSN.PasswordChar = "\0";
            this.txtSN.QueryValue = "";
            this.txtSN.Size = new System.Drawing.Size(400, 21);
            this.txtSN.SupportSwipe = true;
            this.txtSN.TabIndex = 2;
            this.txtSN.TextAlign = "left";
            this.txtSN.TextDataType = "text";
            this.txtSN.TextImeMode = "NoControl";
            this.txtSN.TextMaxLen = "200";
            this.txtSN.TimeInterval = 300;
            this.txtSN.Validation = false;
            this.txtSN.TextKeyDown += new CustomEventHandler(this.txtSN_KeyDown);
            // 
            // btnSubInput1
            // 
            this.btnSubInput1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnSubInput1.AutoSizeWithBackgroudImage = false;
            this.btnSubInput1.BackColor = System.Drawing.Color.Transparent;
            this.btnSubInput1.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn;
            this.btnSubInput1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnSubInput1.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnSubInput1.BorderSize = 1F;
            this.btnSubInput1.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnSubInput1.DisabledBackgroundImage = null;
            this.btnSubInput1.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnSubInput1.GroupName = "";
            this.btnSubInput1.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnSubInput1.HightLightBackgroundImage = null;
            this.btnSubInput1.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnSubInput1.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnSubInput1.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnSubInput1.Image = null;
            this.btnSubInput1.IsHightLight = false;
            this.btnSubInput1.IsLinearGradientBack = false;
            this.btnSubInput1.IsRoundCorner = false;
            this.btnSubInput1.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnSubInput1.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnSubInput1.LinearGradientScale = 1F;
            this.btnSubInput1.Location = new System.Drawing.Point(430, 6);
            this.btnSubInput1.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnSubInput1.MouseDownBackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn_a;
            this.btnSubInput1.MouseDownFont = new System.Drawing.Font("宋体", 9F);
            this.btnSubInput1.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.btnSubInput1.MouseEnterBackgroundImage = null;
            this.btnSubInput1.Name = "btnSubInput1";
            this.btnSubInput1.Size = new System.Drawing.Size(55, 37);
            this.btnSubInput1.TabIndex = 10;
            this.btnSubInput1.Text = "提交(&S)";
            this.btnSubInput1.TextImagePadding = 0;
            this.btnSubInput1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnSubInput1.TextWrap = true;
            this.btnSubInput1.Title = "";
            this.btnSubInput1.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnSubInput1.ToolTips = "";
            this.btnSubInput1.VKCode = 0;
            this.btnSubInput1.Click += new System.EventHandler(this.btnSubmitInput_Click);
            // 
            // tabPage2
            // 
            this.tabPage2.Controls.Add(this.txtStartSN);
            this.tabPage2.Controls.Add(this.txtEndSN);
            this.tabPage2.Controls.Add(this.btnSubInput2);
            this.tabPage2.ImageIndex = 1;
            this.tabPage2.ImageList = ((System.Collections.Generic.List<System.Drawing.Image>)(resources.GetObject("tabPage2.ImageList")));
            this.tabPage2.InactiveBackColor = System.Drawing.Color.Empty;
            this.tabPage2.InactiveTextBackColor = System.Drawing.Color.Empty;
            this.tabPage2.InactiveTextColor = System.Drawing.Color.Empty;
            this.tabPage2.ISDeskPage = false;
            this.tabPage2.Location = new System.Drawing.Point(0, 35);
            this.tabPage2.MOUSEMove = false;
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage2.SelectBackColor = System.Drawing.Color.Empty;
            this.tabPage2.SelectTextBackColor = System.Drawing.Color.Empty;
            this.tabPage2.SelectTextColor = System.Drawing.Color.FromArgb(((int)(((byte)(4)))), ((int)(((byte)(99)))), ((int)(((byte)(189)))));
            this.tabPage2.Size = new System.Drawing.Size(613, 49);
            this.tabPage2.TabIndex = 1;
            this.tabPage2.Title = "批量录入";
            this.tabPage2.ToolTip = "Page";
            // 
            // txtStartSN
            // 
            this.txtStartSN.AllowChars = "";
            this.txtStartSN.AllowSpace = false;
            this.txtStartSN.AutoCaptionWidth = true;
            this.txtStartSN.AutoTitleWidth = "True";
            this.txtStartSN.BackText = null;
            this.txtStartSN.Caption = "开始卡号：";
            this.txtStartSN.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtStartSN.ColSpan = 1;
            this.txtStartSN.DenyChars = "";
            this.txtStartSN.EnableControl = "True";
            this.txtStartSN.Font = new System.Drawing.Font("宋体", 9F);
            this.txtStartSN.InincludedSQL = "";
            this.txtStartSN.Location = new System.Drawing.Point(10, 14);
            this.txtStartSN.MaxReadLength = 3;
            this.txtStartSN.Name = "txtStartSN";
            this.txtStartSN.PasswordChar = "\0";
            this.txtStartSN.QueryValue = "";
            this.txtStartSN.Size = new System.Drawing.Size(200, 21);
            this.txtStartSN.SupportSwipe = true;
            this.txtStartSN.TabIndex = 3;
            this.txtStartSN.TextAlign = "left";
            this.txtStartSN.TextDataType = "text";
            this.txtStartSN.TextImeMode = "NoControl";
            this.txtStartSN.TextMaxLen = "200";
            this.txtStartSN.TimeInterval = 300;
            this.txtStartSN.Validation = false;
            // 
            // txtEndSN
            // 
            this.txtEndSN.AllowChars = "";
            this.txtEndSN.AllowSpace = false;
            this.txtEndSN.AutoCaptionWidth = true;
            this.txtEndSN.AutoTitleWidth = "True";
            this.txtEndSN.BackText = null;
            this.txtEndSN.Caption = "结束卡号：";
            this.txtEndSN.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtEndSN.ColSpan = 1;
            this.txtEndSN.DenyChars = "";
            this.txtEndSN.EnableControl = "True";
            this.txtEndSN.Font = new System.Drawing.Font("宋体", 9F);
            this.txtEndSN.InincludedSQL = "";
            this.txtEndSN.Location = new System.Drawing.Point(220, 14);
            this.txtEndSN.MaxReadLength = 3;
            this.txtEndSN.Name = "txtEndSN";
            this.txtEndSN.PasswordChar = "\0";
            this.txtEndSN.QueryValue = "";
            this.txtEndSN.Size = new System.Drawing.Size(200, 21);
            this.txtEndSN.SupportSwipe = true;
            this.txtEndSN.TabIndex = 4;
            this.txtEndSN.TextAlign = "left";
            this.txtEndSN.TextDataType = "text";
            this.txtEndSN.TextImeMode = "NoControl";
            this.txtEndSN.TextMaxLen = "200";
            this.txtEndSN.TimeInterval = 300;
            this.txtEndSN.Validation = false;
            this.txtEndSN.TextKeyDown += new CustomEventHandler(this.txtEndSN_TextKeyDown);
            // 
            // btnSubInput2
            // 
            this.btnSubInput2.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnSubInput2.AutoSizeWithBackgroudImage = false;
            this.btnSubInput2.BackColor = System.Drawing.Color.Transparent;
            this.btnSubInput2.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn;
            this.btnSubInput2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnSubInput2.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnSubInput2.BorderSize = 1F;
            this.btnSubInput2.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnSubInput2.DisabledBackgroundImage = null;
            this.btnSubInput2.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnSubInput2.GroupName = "";
            this.btnSubInput2.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnSubInput2.HightLightBackgroundImage = null;
            this.btnSubInput2.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnSubInput2.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnSubInput2.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnSubInput2.Image = null;
            this.btnSubInput2.IsHightLight = false;
            this.btnSubInput2.IsLinearGradientBack = false;
            this.btnSubInput2.IsRoundCorner = false;
            this.btnSubInput2.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnSubInput2.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnSubInput2.LinearGradientScale = 1F;
            this.btnSubInput2.Location = new System.Drawing.Point(430, 6);
            this.btnSubInput2.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnSubInput2.MouseDownBackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn_a;
            this.btnSubInput2.MouseDownFont = new System.Drawing.Font("宋体", 9F);
            this.btnSubInput2.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.btnSubInput2.MouseEnterBackgroundImage = null;
            this.btnSubInput2.Name = "btnSubInput2";
            this.btnSubInput2.Size = new System.Drawing.Size(55, 37);
            this.btnSubInput2.TabIndex = 10;
            this.btnSubInput2.Text = "提交(&S)";
            this.btnSubInput2.TextImagePadding = 0;
            this.btnSubInput2.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnSubInput2.TextWrap = true;
            this.btnSubInput2.Title = "";
            this.btnSubInput2.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnSubInput2.ToolTips = "";
            this.btnSubInput2.VKCode = 0;
            this.btnSubInput2.Click += new System.EventHandler(this.btnSubmitInput_Click);
            // 
            // dgvSN
            // 
            this.dgvSN.AllowUserToAddRows = false;
            this.dgvSN.AllowUserToOrderColumns = true;
            this.dgvSN.AllowUserToResizeRows = false;
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.WhiteSmoke;
            this.dgvSN.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
            this.dgvSN.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvSN.BackgroundColor = System.Drawing.Color.White;
            this.dgvSN.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.dgvSN.ColumnHeaderBackgroudImage = ((System.Drawing.Image)(resources.GetObject("dgvSN.ColumnHeaderBackgroudImage")));
            this.dgvSN.ColumnHeaderBorderBottomColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(176)))), ((int)(((byte)(243)))));
            this.dgvSN.ColumnHeaderBorderRightColor = System.Drawing.Color.FromArgb(((int)(((byte)(148)))), ((int)(((byte)(183)))), ((int)(((byte)(241)))));
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgvSN.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
            this.dgvSN.ColumnHeadersHeight = 24;
            this.dgvSN.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            this.dgvSN.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.fchrID,
            this.fchrReceiptID,
            this.fchrReceiptDetailID,
            this.fchrSCNO,
            this.flotAmount,
            this.fbitCheck,
            this.fchrDelete,
            this.fchrErrorInfo});
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgvSN.DefaultCellStyle = dataGridViewCellStyle3;
            this.dgvSN.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.dgvSN.GridColor = System.Drawing.Color.FromArgb(((int)(((byte)(210)))), ((int)(((byte)(224)))), ((int)(((byte)(235)))));
            this.dgvSN.IsShowRowHead = true;
            this.dgvSN.Location = new System.Drawing.Point(3, 99);
            this.dgvSN.MultiSelect = false;
            this.dgvSN.Name = "dgvSN";
            this.dgvSN.RowCellHighLightBackgroundImage = ((System.Drawing.Image)(resources.GetObject("dgvSN.RowCellHighLightBackgroundImage")));
            this.dgvSN.RowHeaderBackgroundImage = ((System.Drawing.Image)(resources.GetObject("dgvSN.RowHeaderBackgroundImage")));
            this.dgvSN.RowHeaderFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.dgvSN.RowHeaderForeColor = System.Drawing.Color.White;
            this.dgvSN.RowHeaderHighLightBackgroundImage = ((System.Drawing.Image)(resources.GetObject("dgvSN.RowHeaderHighLightBackgroundImage")));
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle4.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            dataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgvSN.RowHeadersDefaultCellStyle = dataGridViewCellStyle4;
            this.dgvSN.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.dgvSN.RowTemplate.Height = 23;
            this.dgvSN.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.dgvSN.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvSN.Size = new System.Drawing.Size(610, 190);
            this.dgvSN.TabIndex = 3;
            this.dgvSN.RowPostPaint += new System.Windows.Forms.DataGridViewRowPostPaintEventHandler(this.dgvSN_RowPostPaint);
            this.dgvSN.CellClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvSN_CellClick);
            this.dgvSN.KeyDown += new System.Windows.Forms.KeyEventHandler(this.dgvSN_KeyDown);
            this.dgvSN.CellEnter += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvSN_CellEnter);
            // 
            // fchrID
            // 
            this.fchrID.DataPropertyName = "fchrID";
            this.fchrID.HeaderText = "fchrID";
            this.fchrID.Name = "fchrID";
            this.fchrID.ReadOnly = true;
            this.fchrID.Visible = false;
            // 
            // fchrReceiptID
            // 
            this.fchrReceiptID.DataPropertyName = "fchrReceiptID";
            this.fchrReceiptID.HeaderText = "fchrReceiptID";
            this.fchrReceiptID.Name = "fchrReceiptID";
            this.fchrReceiptID.ReadOnly = true;
            this.fchrReceiptID.Visible = false;
            // 
            // fchrReceiptDetailID
            // 
            this.fchrReceiptDetailID.DataPropertyName = "fchrReceiptDetailID";
            this.fchrReceiptDetailID.HeaderText = "fchrReceiptDetailID";
            this.fchrReceiptDetailID.Name = "fchrReceiptDetailID";
            this.fchrReceiptDetailID.ReadOnly = true;
            this.fchrReceiptDetailID.Visible = false;
            // 
            // fchrSCNO
            // 
            this.fchrSCNO.DataPropertyName = "fchrSCNO";
            this.fchrSCNO.HeaderText = "储值卡卡号";
            this.fchrSCNO.Name = "fchrSCNO";
            this.fchrSCNO.ReadOnly = true;
            this.fchrSCNO.Width = 120;
            // 
            // flotAmount
            // 
            this.flotAmount.DataPropertyName = "flotAmount";
            this.flotAmount.HeaderText = "当前余额";
            this.flotAmount.Name = "flotAmount";
            this.flotAmount.DefaultCellStyle.Format = "#0.00";
            // 
            // fbitCheck
            // 
            this.fbitCheck.DataPropertyName = "fbitCheck";
            this.fbitCheck.HeaderText = "校验结果";
            this.fbitCheck.Name = "fbitCheck";
            this.fbitCheck.ReadOnly = true;
            this.fbitCheck.Visible = false;
            // 
            // fchrDelete
            // 
            this.fchrDelete.DataPropertyName = "fchrDelete";
            this.fchrDelete.HeaderText = "删除";
            this.fchrDelete.Image = ((System.Drawing.Image)(resources.GetObject("fchrDelete.Image")));
            this.fchrDelete.Name = "fchrDelete";
            this.fchrDelete.ReadOnly = true;
            this.fchrDelete.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            // 
            // fchrErrorInfo
            // 
            this.fchrErrorInfo.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.fchrErrorInfo.DataPropertyName = "fchrErrorInfo";
            this.fchrErrorInfo.HeaderText = "失败原因";
            this.fchrErrorInfo.Name = "fchrErrorInfo";
            this.fchrErrorInfo.ReadOnly = true;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.btnFinish);
            this.panel1.Controls.Add(this.btnQuit);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.Location = new System.Drawing.Point(0, 454);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(619, 63);
            this.panel1.TabIndex = 10;
            this.panel1.Click += new System.EventHandler(this.btnFinish_Click);
            // 
            // btnFinish
            // 
            this.btnFinish.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnFinish.AutoSizeWithBackgroudImage = false;
            this.btnFinish.BackColor = System.Drawing.Color.Transparent;
            this.btnFinish.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn;
            this.btnFinish.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnFinish.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnFinish.BorderSize = 1F;
            this.btnFinish.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnFinish.DisabledBackgroundImage = null;
            this.btnFinish.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnFinish.GroupName = "";
            this.btnFinish.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnFinish.HightLightBackgroundImage = null;
            this.btnFinish.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnFinish.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnFinish.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnFinish.Image = ((System.Drawing.Image)(resources.GetObject("btnFinish.Image")));
            this.btnFinish.IsHightLight = false;
            this.btnFinish.IsLinearGradientBack = false;
            this.btnFinish.IsRoundCorner = false;
            this.btnFinish.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnFinish.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnFinish.LinearGradientScale = 1F;
            this.btnFinish.Location = new System.Drawing.Point(429, 14);
            this.btnFinish.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnFinish.MouseDownBackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn_a;
            this.btnFinish.MouseDownFont = new System.Drawing.Font("宋体", 9F);
            this.btnFinish.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.btnFinish.MouseEnterBackgroundImage = null;
            this.btnFinish.Name = "btnFinish";
            this.btnFinish.Size = new System.Drawing.Size(82, 37);
            this.btnFinish.TabIndex = 11;
            this.btnFinish.Text = "确定(&O)";
            this.btnFinish.TextImagePadding = 0;
            this.btnFinish.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnFinish.TextWrap = true;
            this.btnFinish.Title = "";
            this.btnFinish.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnFinish.ToolTips = "";
            this.btnFinish.VKCode = 0;
            this.btnFinish.Click += new System.EventHandler(this.btnFinish_Click);
            // 
            // btnQuit
            // 
            this.btnQuit.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnQuit.AutoSizeWithBackgroudImage = false;
            this.btnQuit.BackColor = System.Drawing.Color.Transparent;
            this.btnQuit.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn;
            this.btnQuit.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnQuit.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnQuit.BorderSize = 1F;
            this.btnQuit.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnQuit.DisabledBackgroundImage = null;
            this.btnQuit.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnQuit.GroupName = "";
            this.btnQuit.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnQuit.HightLightBackgroundImage = null;
            this.btnQuit.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnQuit.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnQuit.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnQuit.Image = ((System.Drawing.Image)(resources.GetObject("btnQuit.Image")));
            this.btnQuit.IsHightLight = false;
            this.btnQuit.IsLinearGradientBack = false;
            this.btnQuit.IsRoundCorner = false;
            this.btnQuit.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnQuit.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnQuit.LinearGradientScale = 1F;
            this.btnQuit.Location = new System.Drawing.Point(524, 14);
            this.btnQuit.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnQuit.MouseDownBackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn_a;
            this.btnQuit.MouseDownFont = new System.Drawing.Font("宋体", 9F);
            this.btnQuit.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.btnQuit.MouseEnterBackgroundImage = null;
            this.btnQuit.Name = "btnQuit";
            this.btnQuit.Size = new System.Drawing.Size(82, 37);
            this.btnQuit.TabIndex = 11;
            this.btnQuit.Text = "退出(&Q)";
            this.btnQuit.TextImagePadding = 0;
            this.btnQuit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnQuit.TextWrap = true;
            this.btnQuit.Title = "";
            this.btnQuit.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnQuit.ToolTips = "";
            this.btnQuit.VKCode = 0;
            this.btnQuit.Click += new System.EventHandler(this.btnQuit_Click);
            // 
            // frmSavingCardNO
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(619, 517);
            this.Controls.Add(this.groupBox2);
            this.Controls.Add(this.groupBox4);
            this.Controls.Add(this.panel1);
            this.DoubleBuffered = true;
            this.KeyPreview = true;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmSavingCardNO";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "储值卡卡号录入";
            this.Load += new System.EventHandler(this.frmSavingCardNO_Load);
            this.Shown += new System.EventHandler(this.frmSavingCardNO_Shown);
            this.groupBox4.ResumeLayout(false);
            this.groupBox2.ResumeLayout(false);
            this.tabInPut.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            this.tabPage2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgvSN)).EndInit();
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private UButton btnSubInput1;
        private UButton btnSubInput2;
        public ExTextBox txtSN;
        private System.Windows.Forms.GroupBox groupBox4;
        private System.Windows.Forms.GroupBox groupBox2;
        private ExTextBox txtEndSN;
        private UDataGridView dgvSN;
        private System.Windows.Forms.Label lblInfo;
        private UButton btnPri;
        private UButton btnNext;
        private ExTextBox txtStartSN;
        private Crownwood.DotNetMagic.Controls.TabControl tabInPut;
        private Crownwood.DotNetMagic.Controls.TabPage tabPage1;
        private Crownwood.DotNetMagic.Controls.TabPage tabPage2;
        private System.Windows.Forms.Label lblInfo3;
        private System.Windows.Forms.Label lblInfo2;
        private System.Windows.Forms.Panel panel1;
        private UButton btnQuit;
        private UButton btnFinish;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrID;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrReceiptID;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrReceiptDetailID;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrSCNO;
        private System.Windows.Forms.DataGridViewTextBoxColumn flotAmount;
        private System.Windows.Forms.DataGridViewCheckBoxColumn fbitCheck;
        private System.Windows.Forms.DataGridViewImageColumn fchrDelete;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrErrorInfo;
        private UFIDA.Retail.ReadCardEquipment.CardScanner cardScanner;
    }
}
