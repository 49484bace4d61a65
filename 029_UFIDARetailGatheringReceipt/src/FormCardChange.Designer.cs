namespace UFIDA.Retail.GatheringReceipt
{
    partial class FormCardChange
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
        /// 设计器支持所需的方法 - 不要修改
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.lblLine = new System.Windows.Forms.Label();
            this.palSubShow = new System.Windows.Forms.Panel();
            this.tablePanelShow = new System.Windows.Forms.TableLayoutPanel();
            this.labRealMoneyValue = new System.Windows.Forms.Label();
            this.labRealMoneyText = new System.Windows.Forms.Label();
            this.labEffectMoneyValue = new System.Windows.Forms.Label();
            this.myStatus = new System.Windows.Forms.StatusStrip();
            this.staSquad = new System.Windows.Forms.ToolStripStatusLabel();
            this.staOpertor = new System.Windows.Forms.ToolStripStatusLabel();
            this.staStoreType = new System.Windows.Forms.ToolStripStatusLabel();
            this.staNetwork = new System.Windows.Forms.ToolStripStatusLabel();
            this.btnClose = new System.Windows.Forms.Button();
            this.btnDoChange = new System.Windows.Forms.Button();
            this.txtOldCardCode = new UFIDA.Retail.Components.ExTextBox();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.txtPhone = new UFIDA.Retail.Components.ExTextBox();
            this.txtCustomer = new UFIDA.Retail.Components.ExTextBox();
            this.txtCardCodeNew = new UFIDA.Retail.Components.ExTextBox();
            this.btnQuery = new System.Windows.Forms.Button();
            this.cmbReasons = new UFIDA.Retail.Components.ExComboBox();
            this.txtPhoneNew = new UFIDA.Retail.Components.ExTextBox();
            this.txtCustomerNew = new UFIDA.Retail.Components.ExTextBox();
            this.btnQueryNew = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.controlVerifiCode = new UFIDA.Retail.Components.ExVerifiControl();
            this.tablePanelShow.SuspendLayout();
            this.myStatus.SuspendLayout();
            this.SuspendLayout();
            // 
            // lblLine
            // 
            this.lblLine.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lblLine.Location = new System.Drawing.Point(2, 88);
            this.lblLine.Name = "lblLine";
            this.lblLine.Size = new System.Drawing.Size(768, 2);
            this.lblLine.TabIndex = 18;
            // 
            // palSubShow
            // 
            this.palSubShow.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.palSubShow.Location = new System.Drawing.Point(0, 0);
            this.palSubShow.Name = "palSubShow";
            this.palSubShow.Size = new System.Drawing.Size(200, 100);
            this.palSubShow.TabIndex = 0;
            // 
            // tablePanelShow
            // 
            this.tablePanelShow.BackColor = System.Drawing.SystemColors.ControlText;
            this.tablePanelShow.ColumnCount = 5;
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150F));
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 15F));
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150F));
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tablePanelShow.Controls.Add(this.labRealMoneyValue, 1, 1);
            this.tablePanelShow.Controls.Add(this.labRealMoneyText, 0, 1);
            this.tablePanelShow.Location = new System.Drawing.Point(0, 0);
            this.tablePanelShow.Name = "tablePanelShow";
            this.tablePanelShow.RowCount = 2;
            this.tablePanelShow.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tablePanelShow.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tablePanelShow.Size = new System.Drawing.Size(200, 100);
            this.tablePanelShow.TabIndex = 0;
            // 
            // labRealMoneyValue
            // 
            this.labRealMoneyValue.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labRealMoneyValue.Font = new System.Drawing.Font("Times New Roman", 24F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labRealMoneyValue.Location = new System.Drawing.Point(153, 20);
            this.labRealMoneyValue.Name = "labRealMoneyValue";
            this.labRealMoneyValue.Size = new System.Drawing.Size(1, 80);
            this.labRealMoneyValue.TabIndex = 6;
            this.labRealMoneyValue.Text = "0.00";
            this.labRealMoneyValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // labRealMoneyText
            // 
            this.labRealMoneyText.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labRealMoneyText.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold);
            this.labRealMoneyText.Location = new System.Drawing.Point(3, 20);
            this.labRealMoneyText.Name = "labRealMoneyText";
            this.labRealMoneyText.Size = new System.Drawing.Size(144, 80);
            this.labRealMoneyText.TabIndex = 5;
            this.labRealMoneyText.Text = "实收金额：";
            this.labRealMoneyText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labEffectMoneyValue
            // 
            this.labEffectMoneyValue.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labEffectMoneyValue.Font = new System.Drawing.Font("Times New Roman", 30F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labEffectMoneyValue.Location = new System.Drawing.Point(542, 0);
            this.labEffectMoneyValue.Name = "labEffectMoneyValue";
            this.labEffectMoneyValue.Size = new System.Drawing.Size(219, 91);
            this.labEffectMoneyValue.TabIndex = 4;
            this.labEffectMoneyValue.Text = "0.00";
            this.labEffectMoneyValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // myStatus
            // 
            this.myStatus.AutoSize = false;
            this.myStatus.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.staSquad,
            this.staOpertor,
            this.staStoreType,
            this.staNetwork});
            this.myStatus.Location = new System.Drawing.Point(0, 375);
            this.myStatus.Name = "myStatus";
            this.myStatus.Size = new System.Drawing.Size(772, 27);
            this.myStatus.SizingGrip = false;
            this.myStatus.TabIndex = 31;
            this.myStatus.Text = "statusStrip1";
            // 
            // staSquad
            // 
            this.staSquad.BackColor = System.Drawing.Color.Transparent;
            this.staSquad.BorderSides = ((System.Windows.Forms.ToolStripStatusLabelBorderSides)((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left | System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) 
            | System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) 
            | System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom)));
            this.staSquad.Name = "staSquad";
            this.staSquad.Size = new System.Drawing.Size(45, 22);
            this.staSquad.Text = "班次：";
            this.staSquad.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // staOpertor
            // 
            this.staOpertor.BackColor = System.Drawing.Color.Transparent;
            this.staOpertor.BorderSides = ((System.Windows.Forms.ToolStripStatusLabelBorderSides)((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left | System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) 
            | System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) 
            | System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom)));
            this.staOpertor.Name = "staOpertor";
            this.staOpertor.Size = new System.Drawing.Size(57, 22);
            this.staOpertor.Text = "操作员：";
            this.staOpertor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // staStoreType
            // 
            this.staStoreType.BackColor = System.Drawing.SystemColors.Control;
            this.staStoreType.BorderSides = ((System.Windows.Forms.ToolStripStatusLabelBorderSides)((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left | System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) 
            | System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) 
            | System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom)));
            this.staStoreType.Name = "staStoreType";
            this.staStoreType.Size = new System.Drawing.Size(69, 22);
            this.staStoreType.Text = "门店类型：";
            // 
            // staNetwork
            // 
            this.staNetwork.BackColor = System.Drawing.SystemColors.Control;
            this.staNetwork.BorderSides = ((System.Windows.Forms.ToolStripStatusLabelBorderSides)((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left | System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) 
            | System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) 
            | System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom)));
            this.staNetwork.Name = "staNetwork";
            this.staNetwork.Size = new System.Drawing.Size(69, 22);
            this.staNetwork.Text = "网络状况：";
            this.staNetwork.Visible = false;
            // 
            // btnClose
            // 
            this.btnClose.BackColor = System.Drawing.Color.AliceBlue;
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point(685, 332);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(80, 28);
            this.btnClose.TabIndex = 10;
            this.btnClose.Text = "退出(Esc)";
            this.btnClose.UseVisualStyleBackColor = false;
            // 
            // btnDoChange
            // 
            this.btnDoChange.BackColor = System.Drawing.Color.AliceBlue;
            this.btnDoChange.Location = new System.Drawing.Point(590, 332);
            this.btnDoChange.Name = "btnDoChange";
            this.btnDoChange.Size = new System.Drawing.Size(80, 28);
            this.btnDoChange.TabIndex = 9;
            this.btnDoChange.Text = "换卡(F4)";
            this.btnDoChange.UseVisualStyleBackColor = false;
            this.btnDoChange.Click += new System.EventHandler(this.btnDoChange_Click);
            // 
            // txtOldCardCode
            // 
            this.txtOldCardCode.AllowChars = "";
            this.txtOldCardCode.AllowSpace = false;
            this.txtOldCardCode.AutoCaptionWidth = true;
            this.txtOldCardCode.AutoTitleWidth = "True";
            this.txtOldCardCode.BackText = null;
            this.txtOldCardCode.Caption = "旧卡卡号:";
            this.txtOldCardCode.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtOldCardCode.ColSpan = 1;
            this.txtOldCardCode.DenyChars = null;
            this.txtOldCardCode.EnableControl = "True";
            this.txtOldCardCode.ForeColor = System.Drawing.SystemColors.ControlText;
            this.txtOldCardCode.ImeMode = System.Windows.Forms.ImeMode.Off;
            this.txtOldCardCode.InincludedSQL = "";
            this.txtOldCardCode.Location = new System.Drawing.Point(12, 15);
            this.txtOldCardCode.MaxReadLength = 3;
            this.txtOldCardCode.Name = "txtOldCardCode";
            this.txtOldCardCode.PasswordChar = "\0";
            this.txtOldCardCode.QueryValue = "";
            this.txtOldCardCode.Size = new System.Drawing.Size(658, 21);
            this.txtOldCardCode.SupportSwipe = false;
            this.txtOldCardCode.TabIndex = 0;
            this.txtOldCardCode.TextAlign = "left";
            this.txtOldCardCode.TextDataType = "text";
            this.txtOldCardCode.TextImeMode = "Disable";
            this.txtOldCardCode.TextMaxLen = "50";
            this.txtOldCardCode.TimeInterval = 300;
            this.txtOldCardCode.ToolTips = "卡    号:";
            this.txtOldCardCode.Validation = false;
            this.txtOldCardCode.TextKeyDown += new UFIDA.Retail.Components.CustomEventHandler(this.txtOld_KeyDown);
            // 
            // timer1
            // 
            this.timer1.Interval = 500;
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            // 
            // txtPhone
            // 
            this.txtPhone.AllowChars = "";
            this.txtPhone.AllowSpace = false;
            this.txtPhone.AutoCaptionWidth = true;
            this.txtPhone.AutoTitleWidth = "True";
            this.txtPhone.BackText = null;
            this.txtPhone.Caption = "手 机 号:";
            this.txtPhone.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtPhone.ColSpan = 1;
            this.txtPhone.DenyChars = null;
            this.txtPhone.EnableControl = "True";
            this.txtPhone.ForeColor = System.Drawing.SystemColors.ControlText;
            this.txtPhone.InincludedSQL = "";
            this.txtPhone.Location = new System.Drawing.Point(12, 51);
            this.txtPhone.MaxReadLength = 3;
            this.txtPhone.Name = "txtPhone";
            this.txtPhone.PasswordChar = "\0";
            this.txtPhone.QueryValue = "";
            this.txtPhone.Size = new System.Drawing.Size(244, 21);
            this.txtPhone.SupportSwipe = false;
            this.txtPhone.TabIndex = 1;
            this.txtPhone.TextAlign = "left";
            this.txtPhone.TextDataType = "text";
            this.txtPhone.TextImeMode = "Disable";
            this.txtPhone.TextMaxLen = "50";
            this.txtPhone.TimeInterval = 300;
            this.txtPhone.ToolTips = "手 机 号:";
            this.txtPhone.Validation = false;
            this.txtPhone.Load += new System.EventHandler(this.txtPhone_Load);
            this.txtPhone.TextKeyDown += new UFIDA.Retail.Components.CustomEventHandler(this.txtOld_KeyDown);
            // 
            // txtCustomer
            // 
            this.txtCustomer.AllowChars = "";
            this.txtCustomer.AllowSpace = false;
            this.txtCustomer.AutoCaptionWidth = true;
            this.txtCustomer.AutoTitleWidth = "True";
            this.txtCustomer.BackText = null;
            this.txtCustomer.Caption = "客户名称:";
            this.txtCustomer.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtCustomer.ColSpan = 1;
            this.txtCustomer.DenyChars = null;
            this.txtCustomer.EnableControl = "True";
            this.txtCustomer.ForeColor = System.Drawing.SystemColors.ControlText;
            this.txtCustomer.InincludedSQL = "";
            this.txtCustomer.Location = new System.Drawing.Point(262, 51);
            this.txtCustomer.MaxReadLength = 3;
            this.txtCustomer.Name = "txtCustomer";
            this.txtCustomer.PasswordChar = "\0";
            this.txtCustomer.QueryValue = "";
            this.txtCustomer.Size = new System.Drawing.Size(408, 21);
            this.txtCustomer.SupportSwipe = false;
            this.txtCustomer.TabIndex = 2;
            this.txtCustomer.TextAlign = "left";
            this.txtCustomer.TextDataType = "text";
            this.txtCustomer.TextImeMode = "Disable";
            this.txtCustomer.TextMaxLen = "50";
            this.txtCustomer.TimeInterval = 300;
            this.txtCustomer.ToolTips = "客户名称:";
            this.txtCustomer.Validation = false;
            this.txtCustomer.TextKeyDown += new UFIDA.Retail.Components.CustomEventHandler(this.txtOld_KeyDown);
            // 
            // txtCardCodeNew
            // 
            this.txtCardCodeNew.AllowChars = "";
            this.txtCardCodeNew.AllowSpace = false;
            this.txtCardCodeNew.AutoCaptionWidth = true;
            this.txtCardCodeNew.AutoTitleWidth = "True";
            this.txtCardCodeNew.BackText = null;
            this.txtCardCodeNew.Caption = "新卡卡号:";
            this.txtCardCodeNew.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtCardCodeNew.ColSpan = 1;
            this.txtCardCodeNew.DenyChars = null;
            this.txtCardCodeNew.EnableControl = "True";
            this.txtCardCodeNew.ForeColor = System.Drawing.SystemColors.ControlText;
            this.txtCardCodeNew.ImeMode = System.Windows.Forms.ImeMode.Off;
            this.txtCardCodeNew.InincludedSQL = "";
            this.txtCardCodeNew.Location = new System.Drawing.Point(12, 104);
            this.txtCardCodeNew.MaxReadLength = 3;
            this.txtCardCodeNew.Name = "txtCardCodeNew";
            this.txtCardCodeNew.PasswordChar = "\0";
            this.txtCardCodeNew.QueryValue = "";
            this.txtCardCodeNew.Size = new System.Drawing.Size(658, 21);
            this.txtCardCodeNew.SupportSwipe = false;
            this.txtCardCodeNew.TabIndex = 4;
            this.txtCardCodeNew.TextAlign = "left";
            this.txtCardCodeNew.TextDataType = "text";
            this.txtCardCodeNew.TextImeMode = "Disable";
            this.txtCardCodeNew.TextMaxLen = "50";
            this.txtCardCodeNew.TimeInterval = 300;
            this.txtCardCodeNew.ToolTips = "卡    号:";
            this.txtCardCodeNew.Validation = false;
            this.txtCardCodeNew.TextKeyDown += new UFIDA.Retail.Components.CustomEventHandler(this.txtNew_KeyDown);
            // 
            // btnQuery
            // 
            this.btnQuery.BackColor = System.Drawing.Color.AliceBlue;
            this.btnQuery.Location = new System.Drawing.Point(685, 44);
            this.btnQuery.Name = "btnQuery";
            this.btnQuery.Size = new System.Drawing.Size(80, 28);
            this.btnQuery.TabIndex = 3;
            this.btnQuery.Text = "查询(F2)";
            this.btnQuery.UseVisualStyleBackColor = false;
            this.btnQuery.Click += new System.EventHandler(this.BtnQuery_Click);
            // 
            // cmbReasons
            // 
            this.cmbReasons.AutoCaptionWidth = false;
            this.cmbReasons.Caption = "换卡原因:";
            this.cmbReasons.ColSpan = 1;
            this.cmbReasons.ControlValue = "";
            this.cmbReasons.ControlValueName = "";
            this.cmbReasons.EnableControl = "True";
            this.cmbReasons.ExpandOnFocus = false;
            this.cmbReasons.InincludedSQL = "";
            this.cmbReasons.Isclear = "1";
            this.cmbReasons.Location = new System.Drawing.Point(12, 182);
            this.cmbReasons.Mustinput = "";
            this.cmbReasons.MyText = "";
            this.cmbReasons.Name = "cmbReasons";
            this.cmbReasons.QueryValue = "-1";
            this.cmbReasons.SelectedIndex = -1;
            this.cmbReasons.Size = new System.Drawing.Size(466, 21);
            this.cmbReasons.TabIndex = 8;
            this.cmbReasons.TextMaxLen = "0";
            this.cmbReasons.ToolTips = "换卡原因";
            this.cmbReasons.UnselectedText = "全部";
            // 
            // txtPhoneNew
            // 
            this.txtPhoneNew.AllowChars = "";
            this.txtPhoneNew.AllowSpace = false;
            this.txtPhoneNew.AutoCaptionWidth = true;
            this.txtPhoneNew.AutoTitleWidth = "True";
            this.txtPhoneNew.BackText = null;
            this.txtPhoneNew.Caption = "手 机 号:";
            this.txtPhoneNew.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtPhoneNew.ColSpan = 1;
            this.txtPhoneNew.DenyChars = null;
            this.txtPhoneNew.EnableControl = "True";
            this.txtPhoneNew.ForeColor = System.Drawing.SystemColors.ControlText;
            this.txtPhoneNew.InincludedSQL = "";
            this.txtPhoneNew.Location = new System.Drawing.Point(12, 141);
            this.txtPhoneNew.MaxReadLength = 3;
            this.txtPhoneNew.Name = "txtPhoneNew";
            this.txtPhoneNew.PasswordChar = "\0";
            this.txtPhoneNew.QueryValue = "";
            this.txtPhoneNew.Size = new System.Drawing.Size(244, 21);
            this.txtPhoneNew.SupportSwipe = false;
            this.txtPhoneNew.TabIndex = 5;
            this.txtPhoneNew.TextAlign = "left";
            this.txtPhoneNew.TextDataType = "text";
            this.txtPhoneNew.TextImeMode = "Disable";
            this.txtPhoneNew.TextMaxLen = "50";
            this.txtPhoneNew.TimeInterval = 300;
            this.txtPhoneNew.ToolTips = "手 机 号:";
            this.txtPhoneNew.Validation = false;
            this.txtPhoneNew.TextKeyDown += new UFIDA.Retail.Components.CustomEventHandler(this.txtNew_KeyDown);
            // 
            // txtCustomerNew
            // 
            this.txtCustomerNew.AllowChars = "";
            this.txtCustomerNew.AllowSpace = false;
            this.txtCustomerNew.AutoCaptionWidth = true;
            this.txtCustomerNew.AutoTitleWidth = "True";
            this.txtCustomerNew.BackText = null;
            this.txtCustomerNew.Caption = "客户名称:";
            this.txtCustomerNew.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtCustomerNew.ColSpan = 1;
            this.txtCustomerNew.DenyChars = null;
            this.txtCustomerNew.EnableControl = "True";
            this.txtCustomerNew.ForeColor = System.Drawing.SystemColors.ControlText;
            this.txtCustomerNew.InincludedSQL = "";
            this.txtCustomerNew.Location = new System.Drawing.Point(262, 141);
            this.txtCustomerNew.MaxReadLength = 3;
            this.txtCustomerNew.Name = "txtCustomerNew";
            this.txtCustomerNew.PasswordChar = "\0";
            this.txtCustomerNew.QueryValue = "";
            this.txtCustomerNew.Size = new System.Drawing.Size(408, 21);
            this.txtCustomerNew.SupportSwipe = false;
            this.txtCustomerNew.TabIndex = 6;
            this.txtCustomerNew.TextAlign = "left";
            this.txtCustomerNew.TextDataType = "text";
            this.txtCustomerNew.TextImeMode = "Disable";
            this.txtCustomerNew.TextMaxLen = "50";
            this.txtCustomerNew.TimeInterval = 300;
            this.txtCustomerNew.ToolTips = "客户名称:";
            this.txtCustomerNew.Validation = false;
            this.txtCustomerNew.TextKeyDown += new UFIDA.Retail.Components.CustomEventHandler(this.txtNew_KeyDown);
            // 
            // btnQueryNew
            // 
            this.btnQueryNew.BackColor = System.Drawing.Color.AliceBlue;
            this.btnQueryNew.Location = new System.Drawing.Point(685, 134);
            this.btnQueryNew.Name = "btnQueryNew";
            this.btnQueryNew.Size = new System.Drawing.Size(80, 28);
            this.btnQueryNew.TabIndex = 7;
            this.btnQueryNew.Text = "查询(F3)";
            this.btnQueryNew.UseVisualStyleBackColor = false;
            this.btnQueryNew.Click += new System.EventHandler(this.BtnQuery_Click);
            // 
            // label1
            // 
            this.label1.BackColor = System.Drawing.Color.Transparent;
            this.label1.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label1.ForeColor = System.Drawing.Color.Red;
            this.label1.Location = new System.Drawing.Point(26, 298);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(537, 77);
            this.label1.TabIndex = 32;
            this.label1.Text = "重要提示：如果储值卡支持断网消费，那么必须把卡片放在写卡器里。          " +
    "看到完成的提示后，再取走卡片！";
            // 
            // controlVerifiCode
            // 
            this.controlVerifiCode.AllowExclude = false;
            this.controlVerifiCode.AllowNull = false;
            this.controlVerifiCode.AutoCaptionWidth = false;
            this.controlVerifiCode.AutoTrim = true;
            this.controlVerifiCode.BackText = "";
            this.controlVerifiCode.Caption = "短信验证码:";
            this.controlVerifiCode.ClearTextWhenLeave = "true";
            this.controlVerifiCode.ColSpan = 1;
            this.controlVerifiCode.ControlValue = "";
            this.controlVerifiCode.EnableControl = "False";
            this.controlVerifiCode.FillControlOnTextLeave = true;
            this.controlVerifiCode.Format = null;
            this.controlVerifiCode.FormatType = null;
            this.controlVerifiCode.IgnoreTextChange = false;
            this.controlVerifiCode.InincludedSQL = "";
            this.controlVerifiCode.IsExclude = false;
            this.controlVerifiCode.IsSendOver = false;
            this.controlVerifiCode.LMark = "";
            this.controlVerifiCode.Location = new System.Drawing.Point(12, 235);
            this.controlVerifiCode.Name = "controlVerifiCode";
            this.controlVerifiCode.Operator = "";
            this.controlVerifiCode.ParentCondition = "";
            this.controlVerifiCode.ShowIcon = false;
            this.controlVerifiCode.Size = new System.Drawing.Size(466, 21);
            this.controlVerifiCode.TabIndex = 36;
            this.controlVerifiCode.TabStop = false;
            this.controlVerifiCode.TextMaxLen = "256";
            this.controlVerifiCode.ToolTips = "短信验证码:";
            this.controlVerifiCode.VerificationCode = "";
            this.controlVerifiCode.VerifiPhone = "";
            this.controlVerifiCode.onClick += new UFIDA.Retail.Components.CustomEventHandler(this.controlVerifiCode_onClick);
            // 
            // FormCardChange
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            this.ClientSize = new System.Drawing.Size(772, 402);
            this.Controls.Add(this.controlVerifiCode);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.cmbReasons);
            this.Controls.Add(this.btnQueryNew);
            this.Controls.Add(this.btnQuery);
            this.Controls.Add(this.txtCustomerNew);
            this.Controls.Add(this.txtPhoneNew);
            this.Controls.Add(this.txtCustomer);
            this.Controls.Add(this.txtPhone);
            this.Controls.Add(this.txtCardCodeNew);
            this.Controls.Add(this.txtOldCardCode);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.btnDoChange);
            this.Controls.Add(this.myStatus);
            this.Controls.Add(this.lblLine);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormCardChange";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "储值卡换卡";
            this.Load += new System.EventHandler(this.frmDeposit_Load);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmDeposit_FormClosing);
            this.tablePanelShow.ResumeLayout(false);
            this.myStatus.ResumeLayout(false);
            this.myStatus.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Label lblLine;
        private System.Windows.Forms.Panel palSubShow;
        private System.Windows.Forms.TableLayoutPanel tablePanelShow;
        private System.Windows.Forms.Label labRealMoneyValue;
        private System.Windows.Forms.Label labRealMoneyText;
        public System.Windows.Forms.Label labEffectMoneyValue;
        private System.Windows.Forms.StatusStrip myStatus;
        private System.Windows.Forms.ToolStripStatusLabel staSquad;
        private System.Windows.Forms.ToolStripStatusLabel staOpertor;
        private System.Windows.Forms.ToolStripStatusLabel staStoreType;
        private System.Windows.Forms.ToolStripStatusLabel staNetwork;
        private System.Windows.Forms.Button btnClose;
        private System.Windows.Forms.Button btnDoChange;
        private UFIDA.Retail.Components.ExTextBox txtOldCardCode;
        private System.Windows.Forms.Timer timer1;
        private UFIDA.Retail.Components.ExTextBox txtPhone;
        private UFIDA.Retail.Components.ExTextBox txtCustomer;
        private UFIDA.Retail.Components.ExTextBox txtCardCodeNew;
        private System.Windows.Forms.Button btnQuery;
        private UFIDA.Retail.Components.ExComboBox cmbReasons;
        private UFIDA.Retail.Components.ExTextBox txtPhoneNew;
        private UFIDA.Retail.Components.ExTextBox txtCustomerNew;
        private System.Windows.Forms.Button btnQueryNew;
        private System.Windows.Forms.Label label1;
        private UFIDA.Retail.Components.ExVerifiControl controlVerifiCode;
    }
}
