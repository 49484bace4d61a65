namespace UFIDA.Retail.RetailReceipt
{
    partial class FormPickUpSelf
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent()
        {
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormPickUpSelf));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle6 = new System.Windows.Forms.DataGridViewCellStyle();
            this.gridMain = new UFIDA.Retail.Components.UDataGridView();
            this.colECTradeCode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colECPickupCode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colECTradeTime = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colMemberNo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colCusPerson = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colDeliverAdd = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colPostalCode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colMobileNo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colQuantitySum = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colECOrderIDMain = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colRetailVouchIDMain = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colECOrderIDDetail = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colMoneySum = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colGatheringMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.gridDetail = new UFIDA.Retail.Components.UDataGridView();
            this.colItemCode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colItemName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colUnit = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colQuantity = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.txtMemberNo = new UFIDA.Retail.Components.UTextInfo();
            this.txtTradeNo = new UFIDA.Retail.Components.UTextInfo();
            this.txtPickupCode = new UFIDA.Retail.Components.UTextInfo();
            this.txtMobileNo = new UFIDA.Retail.Components.UTextInfo();
            this.txtName = new UFIDA.Retail.Components.UTextInfo();
            this.refItem = new UFIDA.Retail.Components.URefControl();
            this.dateOrder = new UFIDA.Retail.Components.ExDatePickerRang();
            this.btnQuery = new UFIDA.Retail.Components.UButton();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridMain)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridDetail)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.splitContainer1);
            this.MainPanel.Size = new System.Drawing.Size(407, 275);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(353, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(255, 16);
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            this.btnCancel.Text = "取消(&C)";
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(168, 16);
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            this.btnOK.Text = "确定(&O)";
            // 
            // BottomPanel
            // 
            this.BottomPanel.Controls.Add(this.btnQuery);
            this.BottomPanel.Size = new System.Drawing.Size(415, 57);
            this.BottomPanel.Controls.SetChildIndex(this.btnQuery, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnOK, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnCancel, 0);
            // 
            // gridMain
            // 
            this.gridMain.AllowUserToAddRows = false;
            this.gridMain.AutoGenerateColumns = false;
            this.gridMain.AllowUserToOrderColumns = true;
            this.gridMain.AllowUserToResizeRows = false;
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.WhiteSmoke;
            this.gridMain.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
            this.gridMain.BackgroundColor = System.Drawing.Color.White;
            this.gridMain.BorderStyle = System.Windows.Forms.BorderStyle.None;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle2.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("宋体", 9F);
            dataGridViewCellStyle2.ForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.gridMain.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
            this.gridMain.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.gridMain.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.colECTradeCode,
            this.colECPickupCode,
            this.colECTradeTime,
            this.colMemberNo,
            this.colCusPerson,
            this.colDeliverAdd,
            this.colPostalCode,
            this.colMobileNo,
            this.colQuantitySum,
            this.colMoneySum,
            this.colGatheringMoney,
            this.colECOrderIDMain,
            this.colRetailVouchIDMain});
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("宋体", 9F);
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.gridMain.DefaultCellStyle = dataGridViewCellStyle3;
            this.gridMain.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.gridMain.GridColor = System.Drawing.Color.FromArgb(210, 224, 235);
            this.gridMain.Location = new System.Drawing.Point(10, 5);
            this.gridMain.MultiSelect = false;
            this.gridMain.Name = "gridMain";
            this.gridMain.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.gridMain.RowTemplate.Height = 23;
            this.gridMain.RowHeadersWidth = 40;
            this.gridMain.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.gridMain.Size = new System.Drawing.Size(423, 125);
            this.gridMain.TabIndex = 6;
            // 
            // colECTradeCode
            // 
            this.colECTradeCode.DataPropertyName = "fchrECTradeCode";
            this.colECTradeCode.HeaderText = "交易编号";
            this.colECTradeCode.Name = "colECTradeCode";
            this.colECTradeCode.ReadOnly = true;
            this.colECTradeCode.Width = 150;
            // 
            // colECPickupCode
            // 
            this.colECPickupCode.DataPropertyName = "fchrPickupCode";
            this.colECPickupCode.HeaderText = "提货码";
            this.colECPickupCode.Name = "colECPickupCode";
            this.colECPickupCode.ReadOnly = true;
            // 
            // colECTradeTime
            // 
            this.colECTradeTime.DataPropertyName = "fdtmECTrade";
            this.colECTradeTime.HeaderText = "交易时间";
            this.colECTradeTime.Name = "colECTradeTime";
            this.colECTradeTime.ReadOnly = true;
            // 
            // colMemberNo
            // 
            this.colMemberNo.DataPropertyName = "fchrMemberNo";
            this.colMemberNo.HeaderText = "买家会员号";
            this.colMemberNo.Name = "colMemberNo";
            this.colMemberNo.ReadOnly = true;
            // 
            // colCusPerson
            // 
            this.colCusPerson.DataPropertyName = "fchrcusperson";
            this.colCusPerson.HeaderText = "收货人姓名";
            this.colCusPerson.Name = "colCusPerson";
            this.colCusPerson.ReadOnly = true;
            // 
            // colDeliverAdd
            // 
            this.colDeliverAdd.DataPropertyName = "fchrdeliveradd";
            this.colDeliverAdd.HeaderText = "收货人详细地址";
            this.colDeliverAdd.Name = "colDeliverAdd";
            this.colDeliverAdd.ReadOnly = true;
            // 
            // colPostalCode
            // 
            this.colPostalCode.DataPropertyName = "fchrPostalCode";
            this.colPostalCode.HeaderText = "收货人邮编";
            this.colPostalCode.Name = "colPostalCode";
            this.colPostalCode.ReadOnly = true;
            // 
            // colMobileNo
            // 
            this.colMobileNo.DataPropertyName = "fchrMobileNo";
            this.colMobileNo.HeaderText = "收货人手机号";
            this.colMobileNo.Name = "colMobileNo";
            this.colMobileNo.ReadOnly = true;
            // 
            // colQuantitySum
            // 
            this.colQuantitySum.DataPropertyName = "flotQuantitySum";
            this.colQuantitySum.HeaderText = "商品数量";
            this.colQuantitySum.Name = "colQuantitySum";
            this.colQuantitySum.ReadOnly = true;
            // 
            // colMoneySum
            // 
            this.colMoneySum.DataPropertyName = "flotMoneySum";
            this.colMoneySum.HeaderText = "商品金额";
            this.colMoneySum.Name = "colMoneySum";
            this.colMoneySum.ReadOnly = true;
            // 
            // colGatheringMoney
            // 
            this.colGatheringMoney.DataPropertyName = "flotGatheringMoney";
            this.colGatheringMoney.HeaderText = "实付金额";
            this.colGatheringMoney.Name = "colGatheringMoney";
            this.colGatheringMoney.ReadOnly = true;
            // 
            // colECOrderIDMain
            // 
            this.colECOrderIDMain.DataPropertyName = "fchrECOrderID";
            this.colECOrderIDMain.HeaderText = "电商订单ID";
            this.colECOrderIDMain.Name = "fchrECOrderID";
            this.colECOrderIDMain.ReadOnly = true;
            this.colECOrderIDMain.Visible = false;
            // 
            // colRetailVouchIDMain
            // 
            this.colRetailVouchIDMain.DataPropertyName = "fchrRetailVouchID";
            this.colRetailVouchIDMain.HeaderText = "零售单单ID";
            this.colRetailVouchIDMain.Name = "fchrRetailVouchID";
            this.colRetailVouchIDMain.ReadOnly = true;
            this.colRetailVouchIDMain.Visible = false;
            // 
            // gridDetail
            // 
            this.gridDetail.AllowUserToAddRows = false;
            this.gridDetail.AutoGenerateColumns = false;
            this.gridDetail.AllowUserToOrderColumns = true;
            this.gridDetail.AllowUserToResizeRows = false;
            dataGridViewCellStyle4.BackColor = System.Drawing.Color.WhiteSmoke;
            this.gridDetail.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle4;
            this.gridDetail.BackgroundColor = System.Drawing.Color.White;
            this.gridDetail.BorderStyle = System.Windows.Forms.BorderStyle.None;
            dataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle5.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle5.Font = new System.Drawing.Font("宋体", 9F);
            dataGridViewCellStyle5.ForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
            dataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.gridDetail.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle5;
            this.gridDetail.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.gridDetail.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.colItemCode,
            this.colItemName,
            this.colUnit,
            this.colQuantity,
            this.colMoney,
            this.colECOrderIDDetail});
            dataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle6.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle6.Font = new System.Drawing.Font("宋体", 9F);
            dataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.gridDetail.DefaultCellStyle = dataGridViewCellStyle6;
            this.gridDetail.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.gridDetail.GridColor = System.Drawing.Color.FromArgb(210, 224, 235);
            this.gridDetail.Location = new System.Drawing.Point(10, 144);
            this.gridDetail.MultiSelect = false;
            this.gridDetail.Name = "gridDetail";
            this.gridDetail.RowHeaderFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.gridDetail.RowHeaderForeColor = System.Drawing.Color.White;
            this.gridDetail.RowHeaderHighLightBackgroundImage = ((System.Drawing.Image)(resources.GetObject("gridDetail.RowHeaderHighLightBackgroundImage")));
            this.gridDetail.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.gridDetail.RowTemplate.Height = 23;
            this.gridDetail.RowHeadersWidth = 40;
            this.gridDetail.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.gridDetail.Size = new System.Drawing.Size(423, 125);
            this.gridDetail.TabIndex = 6;
            // 
            // colItemCode
            // 
            this.colItemCode.DataPropertyName = "存货编码";
            this.colItemCode.HeaderText = "商品编码";
            this.colItemCode.Name = "colItemCode";
            this.colItemCode.ReadOnly = true;
            // 
            // colItemName
            // 
            this.colItemName.DataPropertyName = "存货名称";
            this.colItemName.HeaderText = "商品名称";
            this.colItemName.Name = "colItemName";
            this.colItemName.ReadOnly = true;
            // 
            // colUnit
            // 
            this.colUnit.DataPropertyName = "计量单位";
            this.colUnit.HeaderText = "计量单位";
            this.colUnit.Name = "colUnit";
            this.colUnit.ReadOnly = true;
            // 
            // colQuantity
            // 
            this.colQuantity.DataPropertyName = "flotQuantity";
            this.colQuantity.HeaderText = "数量";
            this.colQuantity.Name = "colQuantity";
            this.colQuantity.ReadOnly = true;
            // 
            // colMoney
            // 
            this.colMoney.DataPropertyName = "flotMoney";
            this.colMoney.HeaderText = "实付金额";
            this.colMoney.Name = "colMoney";
            this.colMoney.ReadOnly = true;
            // 
            // colECOrderIDDetail
            // 
            this.colECOrderIDDetail.DataPropertyName = "fchrECOrderID";
            this.colECOrderIDDetail.HeaderText = "实付金额";
            this.colECOrderIDDetail.Name = "fchrECOrderID";
            this.colECOrderIDDetail.ReadOnly = true;
            this.colECOrderIDDetail.Visible = false;
            // 
            // splitContainer1
            // 
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.Location = new System.Drawing.Point(0, 0);
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.txtMemberNo);
            this.splitContainer1.Panel1.Controls.Add(this.txtTradeNo);
            this.splitContainer1.Panel1.Controls.Add(this.txtPickupCode);
            this.splitContainer1.Panel1.Controls.Add(this.txtMobileNo);
            this.splitContainer1.Panel1.Controls.Add(this.txtName);
            this.splitContainer1.Panel1.Controls.Add(this.refItem);
            this.splitContainer1.Panel1.Controls.Add(this.dateOrder);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.gridMain);
            this.splitContainer1.Panel2.Controls.Add(this.gridDetail);
            this.splitContainer1.Panel2Collapsed = true;
            this.splitContainer1.Size = new System.Drawing.Size(407, 275);
            this.splitContainer1.SplitterDistance = 382;
            this.splitContainer1.TabIndex = 7;
            // 
            // txtMemberNo
            // 
            this.txtMemberNo.AllowChars = "";
            this.txtMemberNo.AllowSpace = false;
            this.txtMemberNo.AutoCaptionWidth = false;
            this.txtMemberNo.AutoTitleWidth = "False";
            this.txtMemberNo.BackText = null;
            this.txtMemberNo.BorderColor = System.Drawing.Color.FromArgb(140, 166, 201);
            this.txtMemberNo.Caption = "买家会员号";
            this.txtMemberNo.ColSpan = 1;
            this.txtMemberNo.DenyChars = "";
            this.txtMemberNo.EnableControl = "True";
            this.txtMemberNo.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtMemberNo.GotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            this.txtMemberNo.InincludedSQL = "";
            this.txtMemberNo.Location = new System.Drawing.Point(37, 254);
            this.txtMemberNo.Name = "txtMemberNo";
            this.txtMemberNo.QueryValue = "";
            this.txtMemberNo.Size = new System.Drawing.Size(330, 35);
            this.txtMemberNo.TabIndex = 13;
            this.txtMemberNo.TextDataType = "text";
            this.txtMemberNo.TextImeMode = "NoControl";
            this.txtMemberNo.TextMaxLen = "256";
            this.txtMemberNo.ToolTips = "买家会员号";
            this.txtMemberNo.Validation = false;
            // 
            // txtTradeNo
            // 
            this.txtTradeNo.AllowChars = "";
            this.txtTradeNo.AllowSpace = false;
            this.txtTradeNo.AutoCaptionWidth = false;
            this.txtTradeNo.AutoTitleWidth = "False";
            this.txtTradeNo.BackText = null;
            this.txtTradeNo.BorderColor = System.Drawing.Color.FromArgb(140, 166, 201);
            this.txtTradeNo.Caption = "交易编号";
            this.txtTradeNo.ColSpan = 1;
            this.txtTradeNo.DenyChars = "";
            this.txtTradeNo.EnableControl = "True";
            this.txtTradeNo.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtTradeNo.GotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            this.txtTradeNo.InincludedSQL = "";
            this.txtTradeNo.Location = new System.Drawing.Point(37, 172);
            this.txtTradeNo.Name = "txtTradeNo";
            this.txtTradeNo.QueryValue = "";
            this.txtTradeNo.Size = new System.Drawing.Size(330, 35);
            this.txtTradeNo.TabIndex = 12;
            this.txtTradeNo.TextDataType = "text";
            this.txtTradeNo.TextImeMode = "NoControl";
            this.txtTradeNo.TextMaxLen = "256";
            this.txtTradeNo.ToolTips = "交易编号";
            this.txtTradeNo.Validation = false;
            // 
            // txtPickupCode
            // 
            this.txtPickupCode.AllowChars = "";
            this.txtPickupCode.AllowSpace = false;
            this.txtPickupCode.AutoCaptionWidth = false;
            this.txtPickupCode.AutoTitleWidth = "False";
            this.txtPickupCode.BackText = null;
            this.txtPickupCode.BorderColor = System.Drawing.Color.FromArgb(140, 166, 201);
            this.txtPickupCode.Caption = "提货码";
            this.txtPickupCode.ColSpan = 1;
            this.txtPickupCode.DenyChars = "";
            this.txtPickupCode.EnableControl = "True";
            this.txtPickupCode.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtPickupCode.GotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            this.txtPickupCode.InincludedSQL = "";
            this.txtPickupCode.Location = new System.Drawing.Point(37, 213);
            this.txtPickupCode.Name = "txtPickupCode";
            this.txtPickupCode.QueryValue = "";
            this.txtPickupCode.Size = new System.Drawing.Size(330, 35);
            this.txtPickupCode.TabIndex = 12;
            this.txtPickupCode.TextDataType = "text";
            this.txtPickupCode.TextImeMode = "NoControl";
            this.txtPickupCode.TextMaxLen = "256";
            this.txtPickupCode.ToolTips = "提货码";
            this.txtPickupCode.Validation = false;
            // 
            // txtMobileNo
            // 
            this.txtMobileNo.AllowChars = "";
            this.txtMobileNo.AllowSpace = false;
            this.txtMobileNo.AutoCaptionWidth = false;
            this.txtMobileNo.AutoTitleWidth = "False";
            this.txtMobileNo.BackText = null;
            this.txtMobileNo.BorderColor = System.Drawing.Color.FromArgb(140, 166, 201);
            this.txtMobileNo.Caption = "收货人手机";
            this.txtMobileNo.ColSpan = 1;
            this.txtMobileNo.DenyChars = "";
            this.txtMobileNo.EnableControl = "True";
            this.txtMobileNo.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtMobileNo.GotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            this.txtMobileNo.InincludedSQL = "";
            this.txtMobileNo.Location = new System.Drawing.Point(37, 91);
            this.txtMobileNo.Name = "txtMobileNo";
            this.txtMobileNo.QueryValue = "";
            this.txtMobileNo.Size = new System.Drawing.Size(330, 35);
            this.txtMobileNo.TabIndex = 10;
            this.txtMobileNo.TextDataType = "text";
            this.txtMobileNo.TextImeMode = "NoControl";
            this.txtMobileNo.TextMaxLen = "256";
            this.txtMobileNo.ToolTips = "收货人手机";
            this.txtMobileNo.Validation = false;
            // 
            // txtName
            // 
            this.txtName.AllowChars = "";
            this.txtName.AllowSpace = false;
            this.txtName.AutoCaptionWidth = false;
            this.txtName.AutoTitleWidth = "False";
            this.txtName.BackText = null;
            this.txtName.BorderColor = System.Drawing.Color.FromArgb(140, 166, 201);
            this.txtName.Caption = "收货人姓名";
            this.txtName.ColSpan = 1;
            this.txtName.DenyChars = "";
            this.txtName.EnableControl = "True";
            this.txtName.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtName.GotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            this.txtName.InincludedSQL = "";
            this.txtName.Location = new System.Drawing.Point(37, 50);
            this.txtName.Name = "txtName";
            this.txtName.QueryValue = "";
            this.txtName.Size = new System.Drawing.Size(330, 35);
            this.txtName.TabIndex = 9;
            this.txtName.TextDataType = "text";
            this.txtName.TextImeMode = "NoControl";
            this.txtName.TextMaxLen = "256";
            this.txtName.ToolTips = "收货人姓名";
            this.txtName.Validation = false;
            // 
            // refItem
            // 
            this.refItem.CaptionFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.refItem.AllowExclude = false;
            this.refItem.AllowNull = false;
            this.refItem.AlwaysShowSelForm = false;
            this.refItem.AutoCaptionWidth = false;
            this.refItem.AutoTrim = true;
            this.refItem.BackText = "";
            this.refItem.Caption = "商品名称";
            this.refItem.ClearTextWhenLeave = "true";
            this.refItem.ColSpan = 1;
            this.refItem.ControlValue = "";
            this.refItem.CustomDataGridDoubleClick = false;
            this.refItem.CustomSQL = null;
            this.refItem.CustomWhereCondition = null;
            this.refItem.EnableControl = "True";
            this.refItem.FillControlOnTextLeave = true;
            this.refItem.FocusOnFilter = false;
            this.refItem.Format = null;
            this.refItem.FormatType = null;
            this.refItem.IgnoreTextChange = false;
            this.refItem.InincludedSQL = "";
            this.refItem.InitControlValueSQL = null;
            this.refItem.IsExclude = false;
            this.refItem.IsGetNameByID = false;
            this.refItem.IsShowType = false;
            this.refItem.IsTouchPanelStyle = true;
            this.refItem.LMark = "";
            this.refItem.Location = new System.Drawing.Point(37, 132);
            this.refItem.MaxSelectCount = int.MaxValue;
            this.refItem.MultiSelect = 0;
            this.refItem.Name = "refItem";
            this.refItem.Operator = "";
            this.refItem.PageNumber = null;
            this.refItem.ParentCondition = "";
            this.refItem.ParserParentCondition = "";
            this.refItem.QueryValue = "{##}{##}";
            this.refItem.RefElementHeight = 60;
            this.refItem.RefElementWidth = 80;
            this.refItem.RefID = "";
            this.refItem.RefName = "";
            this.refItem.RefNo = "";
            this.refItem.ResultXMl = "";
            this.refItem.RMark = "";
            this.refItem.SelectedDataSet = null;
            this.refItem.SelectedPanelHeight = 100;
            this.refItem.SelectedPanelVisible = false;
            this.refItem.SelectForm = null;
            this.refItem.SelectFormHeight = 480;
            this.refItem.SelectFormWidth = 640;
            this.refItem.ShowBtnClear = true;
            this.refItem.ShowFilterCondition = true;
            this.refItem.Size = new System.Drawing.Size(330, 33);
            this.refItem.TabIndex = 11;
            this.refItem.TempalteID = "ref_Item";
            this.refItem.TextMaxLen = "256";
            this.refItem.ToolTips = "商品名称";
            this.refItem.TypeTemplateID = "";
            this.refItem.UseTextValue = false;
            // 
            // dateOrder
            // 
            this.dateOrder.Caption = "交易日期范围";
            this.dateOrder.ControlValue = "2014-05-26{##}2014-05-26";
            this.dateOrder.DateFormat = "yyyy-MM-dd";
            this.dateOrder.EnableControl = "True";
            this.dateOrder.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.dateOrder.Location = new System.Drawing.Point(37, 21);
            this.dateOrder.Name = "dateOrder";
            this.dateOrder.QueryValue = "2014-05-26{##}2014-05-26";
            this.dateOrder.ReturnValueFormat = "";
            this.dateOrder.Size = new System.Drawing.Size(330, 23);
            this.dateOrder.TabIndex = 8;
            this.dateOrder.TextMaxLen = "";
            this.dateOrder.ToolTips = "交货日期范围";
            // 
            // btnQuery
            // 
            this.btnQuery.AutoSizeWithBackgroudImage = true;
            this.btnQuery.BackColor = System.Drawing.Color.Transparent;
            this.btnQuery.BackgroundImage = global::UFIDA.Retail.RetailReceipt.Properties.Resources.formBtn;
            this.btnQuery.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnQuery.BorderSize = 1F;
            this.btnQuery.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnQuery.DisabledBackgroundImage = null;
            this.btnQuery.DisabledForeColor = System.Drawing.Color.FromArgb(173, 173, 173);
            this.btnQuery.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnQuery.ForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
            this.btnQuery.GroupName = "";
            this.btnQuery.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnQuery.HightLightBackgroundImage = null;
            this.btnQuery.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnQuery.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnQuery.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnQuery.Image = null;
            this.btnQuery.IsHightLight = false;
            this.btnQuery.IsLinearGradientBack = true;
            this.btnQuery.IsRoundCorner = false;
            this.btnQuery.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnQuery.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnQuery.LinearGradientScale = 1F;
            this.btnQuery.Location = new System.Drawing.Point(81, 16);
            this.btnQuery.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnQuery.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnQuery.MouseDownBackgroundImage = global::UFIDA.Retail.RetailReceipt.Properties.Resources.formBtn_a;
            this.btnQuery.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnQuery.MouseDownForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
            this.btnQuery.MouseEnterBackgroundImage = null;
            this.btnQuery.Name = "btnQuery";
            this.btnQuery.Size = new System.Drawing.Size(78, 37);
            this.btnQuery.TabIndex = 1;
            this.btnQuery.Text = "查询(&Q)";
            this.btnQuery.TextImagePadding = 0;
            this.btnQuery.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnQuery.TextWrap = true;
            this.btnQuery.Title = "";
            this.btnQuery.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnQuery.ToolTips = "";
            this.btnQuery.VKCode = 0;
            this.btnQuery.Click += new System.EventHandler(this.btnQuery_Click);
            // 
            // FormPickUpSelf
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(415, 479);
            this.Name = "FormPickUpSelf";
            this.Text = "门店自提";
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gridMain)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridDetail)).EndInit();
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private UFIDA.Retail.Components.UDataGridView gridDetail;
        private UFIDA.Retail.Components.UDataGridView gridMain;
        private System.Windows.Forms.SplitContainer splitContainer1;
        private UFIDA.Retail.Components.UTextInfo txtMemberNo;
        private UFIDA.Retail.Components.UTextInfo txtTradeNo;
        private UFIDA.Retail.Components.UTextInfo txtPickupCode;
        private UFIDA.Retail.Components.UTextInfo txtMobileNo;
        private UFIDA.Retail.Components.UTextInfo txtName;
        private UFIDA.Retail.Components.URefControl refItem;
        private UFIDA.Retail.Components.ExDatePickerRang dateOrder;
        private System.Windows.Forms.DataGridViewTextBoxColumn colECTradeCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn colECPickupCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn colECTradeTime;
        private System.Windows.Forms.DataGridViewTextBoxColumn colMemberNo;
        private System.Windows.Forms.DataGridViewTextBoxColumn colCusPerson;
        private System.Windows.Forms.DataGridViewTextBoxColumn colDeliverAdd;
        private System.Windows.Forms.DataGridViewTextBoxColumn colPostalCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn colMobileNo;
        private System.Windows.Forms.DataGridViewTextBoxColumn colQuantitySum;
        private System.Windows.Forms.DataGridViewTextBoxColumn colMoneySum;
        private System.Windows.Forms.DataGridViewTextBoxColumn colGatheringMoney;
        private System.Windows.Forms.DataGridViewTextBoxColumn colECOrderIDMain;
        private System.Windows.Forms.DataGridViewTextBoxColumn colRetailVouchIDMain;
        private UFIDA.Retail.Components.UButton btnQuery;
        private System.Windows.Forms.DataGridViewTextBoxColumn colItemCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn colItemName;
        private System.Windows.Forms.DataGridViewTextBoxColumn colUnit;
        private System.Windows.Forms.DataGridViewTextBoxColumn colQuantity;
        private System.Windows.Forms.DataGridViewTextBoxColumn colMoney;
        private System.Windows.Forms.DataGridViewTextBoxColumn colECOrderIDDetail;
    }
}
