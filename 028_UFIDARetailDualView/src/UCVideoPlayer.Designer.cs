namespace UFIDA.Retail.DualView
{
    partial class UCVideoPlayer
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
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(UCVideoPlayer));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle6 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle7 = new System.Windows.Forms.DataGridViewCellStyle();
            this.lvFileList = new System.Windows.Forms.ListView();
            this.contextMenu2 = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.menuItemAddImage = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemDelImage = new System.Windows.Forms.ToolStripMenuItem();
            this.imageListForLv = new System.Windows.Forms.ImageList(this.components);
            this.ctcRetail = new UFIDA.Retail.DualView.Controls.CustomerTabControl();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.panel1 = new System.Windows.Forms.Panel();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.lblQuantityTitle1 = new System.Windows.Forms.Label();
            this.lblQuantity1 = new System.Windows.Forms.Label();
            this.lblAmount1 = new System.Windows.Forms.Label();
            this.lblAmountTitle1 = new System.Windows.Forms.Label();
            this.splitter1 = new System.Windows.Forms.Splitter();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.menuVisibleSetting = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.menuColumnVisible = new System.Windows.Forms.ToolStripMenuItem();
            this.dataGridViewRetail = new UFIDA.Retail.DualView.UControlDataGrid();
            this.ColItemCode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColItemName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColUnitName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColQuantity = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColPrice = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColQuotePrice = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColAmount = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.panel2 = new System.Windows.Forms.Panel();
            this.tableLayoutPanelRetail = new System.Windows.Forms.TableLayoutPanel();
            this.lblQuantityTitle = new System.Windows.Forms.Label();
            this.lblQuantity = new System.Windows.Forms.Label();
            this.lblAmount = new System.Windows.Forms.Label();
            this.lblAmountTitle = new System.Windows.Forms.Label();
            this.contextMenu2.SuspendLayout();
            this.ctcRetail.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.tabPage2.SuspendLayout();
            this.menuVisibleSetting.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridViewRetail)).BeginInit();
            this.panel2.SuspendLayout();
            this.tableLayoutPanelRetail.SuspendLayout();
            this.SuspendLayout();
            // 
            // lvFileList
            // 
            this.lvFileList.BackColor = System.Drawing.SystemColors.Window;
            this.lvFileList.ContextMenuStrip = this.contextMenu2;
            this.lvFileList.Dock = System.Windows.Forms.DockStyle.Top;
            this.lvFileList.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lvFileList.ForeColor = System.Drawing.SystemColors.WindowText;
            this.lvFileList.LargeImageList = this.imageListForLv;
            this.lvFileList.Location = new System.Drawing.Point(0, 0);
            this.lvFileList.Margin = new System.Windows.Forms.Padding(7, 6, 7, 6);
            this.lvFileList.Name = "lvFileList";
            this.lvFileList.ShowItemToolTips = true;
            this.lvFileList.Size = new System.Drawing.Size(482, 68);
            this.lvFileList.TabIndex = 1;
            this.lvFileList.UseCompatibleStateImageBehavior = false;
            this.lvFileList.SelectedIndexChanged += new System.EventHandler(this.lvImageList_SelectedIndexChanged);
            // 
            // contextMenu2
            // 
            this.contextMenu2.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemAddImage,
            this.menuItemDelImage});
            this.contextMenu2.Name = "contextMenu2";
            this.contextMenu2.Size = new System.Drawing.Size(183, 48);
            // 
            // menuItemAddImage
            // 
            this.menuItemAddImage.Name = "menuItemAddImage";
            this.menuItemAddImage.Size = new System.Drawing.Size(182, 22);
            this.menuItemAddImage.Text = "添加图片和视频..(&A)";
            this.menuItemAddImage.Click += new System.EventHandler(this.menuItemAddFile_Click);
            // 
            // menuItemDelImage
            // 
            this.menuItemDelImage.Name = "menuItemDelImage";
            this.menuItemDelImage.Size = new System.Drawing.Size(182, 22);
            this.menuItemDelImage.Text = "删除(&D)";
            this.menuItemDelImage.Click += new System.EventHandler(this.menuItemDelFile_Click);
            // 
            // imageListForLv
            // 
            this.imageListForLv.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.imageListForLv.ImageSize = new System.Drawing.Size(32, 32);
            this.imageListForLv.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // ctcRetail
            // 
            this.ctcRetail.Controls.Add(this.tabPage1);
            this.ctcRetail.Controls.Add(this.tabPage2);
            this.ctcRetail.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ctcRetail.Location = new System.Drawing.Point(0, 0);
            this.ctcRetail.Margin = new System.Windows.Forms.Padding(0);
            this.ctcRetail.Multiline = true;
            this.ctcRetail.Name = "ctcRetail";
            this.ctcRetail.SelectedIndex = 0;
            this.ctcRetail.Size = new System.Drawing.Size(490, 459);
            this.ctcRetail.TabIndex = 5;
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add(this.panel1);
            this.tabPage1.Controls.Add(this.tableLayoutPanel1);
            this.tabPage1.Controls.Add(this.splitter1);
            this.tabPage1.Controls.Add(this.lvFileList);
            this.tabPage1.Font = new System.Drawing.Font("宋体", 15.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.tabPage1.Location = new System.Drawing.Point(4, 35);
            this.tabPage1.Margin = new System.Windows.Forms.Padding(0);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Size = new System.Drawing.Size(482, 420);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Text = "视频设置";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // panel1
            // 
            this.panel1.BackColor = System.Drawing.SystemColors.WindowFrame;
            this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel1.Location = new System.Drawing.Point(0, 71);
            this.panel1.Margin = new System.Windows.Forms.Padding(7, 6, 7, 6);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(482, 301);
            this.panel1.TabIndex = 8;
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.BackColor = System.Drawing.SystemColors.Control;
            this.tableLayoutPanel1.BackgroundImage = global::UFIDA.Retail.DualView.Properties.Resources.money_bg;
            this.tableLayoutPanel1.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Single;
            this.tableLayoutPanel1.ColumnCount = 6;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20F));
            this.tableLayoutPanel1.Controls.Add(this.lblQuantityTitle1, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.lblQuantity1, 1, 0);
            this.tableLayoutPanel1.Controls.Add(this.lblAmount1, 4, 0);
            this.tableLayoutPanel1.Controls.Add(this.lblAmountTitle1, 3, 0);
            this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 372);
            this.tableLayoutPanel1.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 1;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.Size = new System.Drawing.Size(482, 48);
            this.tableLayoutPanel1.TabIndex = 9;
            // 
            // lblQuantityTitle1
            // 
            this.lblQuantityTitle1.AutoSize = true;
            this.lblQuantityTitle1.BackColor = System.Drawing.Color.Transparent;
            this.lblQuantityTitle1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblQuantityTitle1.ForeColor = System.Drawing.SystemColors.Info;
            this.lblQuantityTitle1.Location = new System.Drawing.Point(5, 1);
            this.lblQuantityTitle1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblQuantityTitle1.Name = "lblQuantityTitle1";
            this.lblQuantityTitle1.Size = new System.Drawing.Size(63, 63);
            this.lblQuantityTitle1.TabIndex = 0;
            this.lblQuantityTitle1.Text = "数量合计";
            this.lblQuantityTitle1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblQuantity1
            // 
            this.lblQuantity1.AutoSize = true;
            this.lblQuantity1.BackColor = System.Drawing.Color.Transparent;
            this.lblQuantity1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblQuantity1.ForeColor = System.Drawing.SystemColors.Info;
            this.lblQuantity1.Location = new System.Drawing.Point(77, 1);
            this.lblQuantity1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblQuantity1.Name = "lblQuantity1";
            this.lblQuantity1.Size = new System.Drawing.Size(63, 63);
            this.lblQuantity1.TabIndex = 1;
            this.lblQuantity1.Text = "0.00";
            this.lblQuantity1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lblAmount1
            // 
            this.lblAmount1.AutoSize = true;
            this.lblAmount1.BackColor = System.Drawing.Color.Transparent;
            this.lblAmount1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblAmount1.Font = new System.Drawing.Font("宋体", 15F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblAmount1.ForeColor = System.Drawing.SystemColors.Info;
            this.lblAmount1.Location = new System.Drawing.Point(317, 1);
            this.lblAmount1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblAmount1.Name = "lblAmount1";
            this.lblAmount1.Size = new System.Drawing.Size(63, 63);
            this.lblAmount1.TabIndex = 3;
            this.lblAmount1.Text = "0.00";
            this.lblAmount1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lblAmountTitle1
            // 
            this.lblAmountTitle1.AutoSize = true;
            this.lblAmountTitle1.BackColor = System.Drawing.Color.Transparent;
            this.lblAmountTitle1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblAmountTitle1.ForeColor = System.Drawing.SystemColors.Info;
            this.lblAmountTitle1.Location = new System.Drawing.Point(245, 1);
            this.lblAmountTitle1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblAmountTitle1.Name = "lblAmountTitle1";
            this.lblAmountTitle1.Size = new System.Drawing.Size(63, 63);
            this.lblAmountTitle1.TabIndex = 2;
            this.lblAmountTitle1.Text = "实销金额合计";
            this.lblAmountTitle1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // splitter1
            // 
            this.splitter1.Dock = System.Windows.Forms.DockStyle.Top;
            this.splitter1.Location = new System.Drawing.Point(0, 68);
            this.splitter1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.splitter1.Name = "splitter1";
            this.splitter1.Size = new System.Drawing.Size(482, 3);
            this.splitter1.TabIndex = 3;
            this.splitter1.TabStop = false;
            // 
            // tabPage2
            // 
            this.tabPage2.ContextMenuStrip = this.menuVisibleSetting;
            this.tabPage2.Controls.Add(this.dataGridViewRetail);
            this.tabPage2.Controls.Add(this.panel2);
            this.tabPage2.Font = new System.Drawing.Font("宋体", 15.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.tabPage2.Location = new System.Drawing.Point(4, 35);
            this.tabPage2.Margin = new System.Windows.Forms.Padding(0);
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Size = new System.Drawing.Size(482, 420);
            this.tabPage2.TabIndex = 1;
            this.tabPage2.Text = "零售信息设置";
            this.tabPage2.UseVisualStyleBackColor = true;
            // 
            // menuVisibleSetting
            // 
            this.menuVisibleSetting.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuColumnVisible});
            this.menuVisibleSetting.Name = "menuVisibleSetting";
            this.menuVisibleSetting.Size = new System.Drawing.Size(137, 26);
            // 
            // menuColumnVisible
            // 
            this.menuColumnVisible.Name = "menuColumnVisible";
            this.menuColumnVisible.Size = new System.Drawing.Size(136, 22);
            this.menuColumnVisible.Text = "设置列可见";
            this.menuColumnVisible.Click += new System.EventHandler(this.menuItemColVisible_Click);
            // 
            // dataGridViewRetail
            // 
            this.dataGridViewRetail.AllowUserToAddRows = false;
            this.dataGridViewRetail.AllowUserToDeleteRows = false;
            this.dataGridViewRetail.AllowUserToOrderColumns = true;
            this.dataGridViewRetail.AllowUserToResizeRows = false;
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.WhiteSmoke;
            this.dataGridViewRetail.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
            this.dataGridViewRetail.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCells;
            this.dataGridViewRetail.BackgroundColor = System.Drawing.SystemColors.Window;
            this.dataGridViewRetail.ColumnHeaderBackgroudImage = ((System.Drawing.Image)(resources.GetObject("dataGridViewRetail.ColumnHeaderBackgroudImage")));
            this.dataGridViewRetail.ColumnHeaderBorderBottomColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(176)))), ((int)(((byte)(243)))));
            this.dataGridViewRetail.ColumnHeaderBorderRightColor = System.Drawing.Color.FromArgb(((int)(((byte)(148)))), ((int)(((byte)(183)))), ((int)(((byte)(241)))));
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(16)))), ((int)(((byte)(40)))), ((int)(((byte)(110)))));
            dataGridViewCellStyle2.Font = new System.Drawing.Font("宋体", 15.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dataGridViewRetail.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
            this.dataGridViewRetail.ColumnHeadersHeight = 30;
            this.dataGridViewRetail.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            this.dataGridViewRetail.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.ColItemCode,
            this.ColItemName,
            this.ColUnitName,
            this.ColQuantity,
            this.ColPrice,
            this.ColQuotePrice,
            this.ColAmount});
            this.dataGridViewRetail.ContextMenuStrip = this.menuVisibleSetting;
            this.dataGridViewRetail.CurrentRowIndex = -1;
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("宋体", 15.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(72)))), ((int)(((byte)(72)))), ((int)(((byte)(72)))));
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.PaleTurquoise;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dataGridViewRetail.DefaultCellStyle = dataGridViewCellStyle3;
            this.dataGridViewRetail.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dataGridViewRetail.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.dataGridViewRetail.IsFormRetail = false;
            this.dataGridViewRetail.IsShowRowHead = true;
            this.dataGridViewRetail.Location = new System.Drawing.Point(0, 0);
            this.dataGridViewRetail.Margin = new System.Windows.Forms.Padding(0);
            this.dataGridViewRetail.MultiSelect = false;
            this.dataGridViewRetail.Name = "dataGridViewRetail";
            this.dataGridViewRetail.ReadOnly = true;
            this.dataGridViewRetail.RowCellHighLightBackgroundImage = null;
            this.dataGridViewRetail.RowHeaderBackgroundImage = ((System.Drawing.Image)(resources.GetObject("dataGridViewRetail.RowHeaderBackgroundImage")));
            this.dataGridViewRetail.RowHeaderFont = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.dataGridViewRetail.RowHeaderForeColor = System.Drawing.Color.White;
            this.dataGridViewRetail.RowHeaderHighLightBackgroundImage = null;
            this.dataGridViewRetail.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            dataGridViewCellStyle4.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            dataGridViewCellStyle4.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(72)))), ((int)(((byte)(72)))), ((int)(((byte)(72)))));
            this.dataGridViewRetail.RowsDefaultCellStyle = dataGridViewCellStyle4;
            this.dataGridViewRetail.RowTemplate.Height = 23;
            this.dataGridViewRetail.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dataGridViewRetail.Size = new System.Drawing.Size(482, 366);
            this.dataGridViewRetail.TabIndex = 1;
            this.dataGridViewRetail.ColumnWidthChanged += new System.Windows.Forms.DataGridViewColumnEventHandler(this.dataGridViewRetail_ColumnWidthChanged);
            // 
            // ColItemCode
            // 
            this.ColItemCode.DataPropertyName = "ItemCode";
            this.ColItemCode.HeaderText = "商品编码";
            this.ColItemCode.Name = "ColItemCode";
            this.ColItemCode.ReadOnly = true;
            this.ColItemCode.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.ColItemCode.Width = 120;
            // 
            // ColItemName
            // 
            this.ColItemName.DataPropertyName = "ItemName";
            this.ColItemName.HeaderText = "商品名称";
            this.ColItemName.Name = "ColItemName";
            this.ColItemName.ReadOnly = true;
            this.ColItemName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.ColItemName.Width = 120;
            // 
            // ColUnitName
            // 
            this.ColUnitName.DataPropertyName = "UnitName";
            this.ColUnitName.HeaderText = "计量单位";
            this.ColUnitName.Name = "ColUnitName";
            this.ColUnitName.ReadOnly = true;
            this.ColUnitName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.ColUnitName.Width = 113;
            // 
            // ColQuantity
            // 
            this.ColQuantity.DataPropertyName = "Quantity";
            dataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight;
            this.ColQuantity.DefaultCellStyle = dataGridViewCellStyle5;
            this.ColQuantity.HeaderText = "数量";
            this.ColQuantity.Name = "ColQuantity";
            this.ColQuantity.ReadOnly = true;
            this.ColQuantity.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.ColQuantity.Width = 63;
            // 
            // ColPrice
            // 
            this.ColPrice.DataPropertyName = "Price";
            dataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight;
            this.ColPrice.DefaultCellStyle = dataGridViewCellStyle6;
            this.ColPrice.HeaderText = "实销价";
            this.ColPrice.Name = "ColPrice";
            this.ColPrice.ReadOnly = true;
            this.ColPrice.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.ColPrice.Width = 120;
            // 
            // ColQuotePrice
            // 
            this.ColQuotePrice.DataPropertyName = "QuotePrice";
            this.ColQuotePrice.DefaultCellStyle = dataGridViewCellStyle6;
            this.ColQuotePrice.HeaderText = "零售价";
            this.ColQuotePrice.Name = "ColQuotePrice";
            this.ColQuotePrice.ReadOnly = true;
            this.ColQuotePrice.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.ColQuotePrice.Width = 120;
            // 
            // ColAmount
            // 
            this.ColAmount.DataPropertyName = "Amount";
            dataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight;
            this.ColAmount.DefaultCellStyle = dataGridViewCellStyle7;
            this.ColAmount.HeaderText = "实销金额";
            this.ColAmount.Name = "ColAmount";
            this.ColAmount.ReadOnly = true;
            this.ColAmount.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.ColAmount.Width = 120;
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.tableLayoutPanelRetail);
            this.panel2.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel2.Location = new System.Drawing.Point(0, 366);
            this.panel2.Margin = new System.Windows.Forms.Padding(0);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(482, 54);
            this.panel2.TabIndex = 0;
            // 
            // tableLayoutPanelRetail
            // 
            this.tableLayoutPanelRetail.BackColor = System.Drawing.SystemColors.Control;
            this.tableLayoutPanelRetail.BackgroundImage = global::UFIDA.Retail.DualView.Properties.Resources.money_bg;
            this.tableLayoutPanelRetail.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Single;
            this.tableLayoutPanelRetail.ColumnCount = 6;
            this.tableLayoutPanelRetail.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15F));
            this.tableLayoutPanelRetail.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15F));
            this.tableLayoutPanelRetail.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20F));
            this.tableLayoutPanelRetail.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15F));
            this.tableLayoutPanelRetail.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15F));
            this.tableLayoutPanelRetail.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20F));
            this.tableLayoutPanelRetail.Controls.Add(this.lblQuantityTitle, 0, 0);
            this.tableLayoutPanelRetail.Controls.Add(this.lblQuantity, 1, 0);
            this.tableLayoutPanelRetail.Controls.Add(this.lblAmount, 4, 0);
            this.tableLayoutPanelRetail.Controls.Add(this.lblAmountTitle, 3, 0);
            this.tableLayoutPanelRetail.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.tableLayoutPanelRetail.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelRetail.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelRetail.Name = "tableLayoutPanelRetail";
            this.tableLayoutPanelRetail.RowCount = 1;
            this.tableLayoutPanelRetail.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelRetail.Size = new System.Drawing.Size(482, 54);
            this.tableLayoutPanelRetail.TabIndex = 1;
            // 
            // lblQuantityTitle
            // 
            this.lblQuantityTitle.AutoSize = true;
            this.lblQuantityTitle.BackColor = System.Drawing.Color.Transparent;
            this.lblQuantityTitle.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblQuantityTitle.ForeColor = System.Drawing.SystemColors.Info;
            this.lblQuantityTitle.Location = new System.Drawing.Point(5, 1);
            this.lblQuantityTitle.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblQuantityTitle.Name = "lblQuantityTitle";
            this.lblQuantityTitle.Size = new System.Drawing.Size(63, 63);
            this.lblQuantityTitle.TabIndex = 0;
            this.lblQuantityTitle.Text = "数量合计";
            this.lblQuantityTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblQuantity
            // 
            this.lblQuantity.AutoSize = true;
            this.lblQuantity.BackColor = System.Drawing.Color.Transparent;
            this.lblQuantity.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblQuantity.ForeColor = System.Drawing.SystemColors.Info;
            this.lblQuantity.Location = new System.Drawing.Point(77, 1);
            this.lblQuantity.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblQuantity.Name = "lblQuantity";
            this.lblQuantity.Size = new System.Drawing.Size(63, 63);
            this.lblQuantity.TabIndex = 1;
            this.lblQuantity.Text = "0.00";
            this.lblQuantity.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lblAmount
            // 
            this.lblAmount.AutoSize = true;
            this.lblAmount.BackColor = System.Drawing.Color.Transparent;
            this.lblAmount.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblAmount.Font = new System.Drawing.Font("宋体", 15F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblAmount.ForeColor = System.Drawing.SystemColors.Info;
            this.lblAmount.Location = new System.Drawing.Point(317, 1);
            this.lblAmount.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblAmount.Name = "lblAmount";
            this.lblAmount.Size = new System.Drawing.Size(63, 63);
            this.lblAmount.TabIndex = 3;
            this.lblAmount.Text = "0.00";
            this.lblAmount.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lblAmountTitle
            // 
            this.lblAmountTitle.AutoSize = true;
            this.lblAmountTitle.BackColor = System.Drawing.Color.Transparent;
            this.lblAmountTitle.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblAmountTitle.ForeColor = System.Drawing.SystemColors.Info;
            this.lblAmountTitle.Location = new System.Drawing.Point(245, 1);
            this.lblAmountTitle.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblAmountTitle.Name = "lblAmountTitle";
            this.lblAmountTitle.Size = new System.Drawing.Size(63, 63);
            this.lblAmountTitle.TabIndex = 2;
            this.lblAmountTitle.Text = "实销金额合计";
            this.lblAmountTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // UCVideoPlayer
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(13F, 24F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.ctcRetail);
            this.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "UCVideoPlayer";
            this.Size = new System.Drawing.Size(490, 459);
            this.Load += new System.EventHandler(this.UCVideoPlayer_Load);
            this.contextMenu2.ResumeLayout(false);
            this.ctcRetail.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.tabPage2.ResumeLayout(false);
            this.menuVisibleSetting.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dataGridViewRetail)).EndInit();
            this.panel2.ResumeLayout(false);
            this.tableLayoutPanelRetail.ResumeLayout(false);
            this.tableLayoutPanelRetail.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion
        private System.Windows.Forms.ImageList imageListForLv;
        private System.Windows.Forms.ListView lvFileList;
        private System.Windows.Forms.ContextMenuStrip contextMenu2;
        private System.Windows.Forms.ToolStripMenuItem menuItemAddImage;
        private System.Windows.Forms.ToolStripMenuItem menuItemDelImage;
        private Controls.CustomerTabControl ctcRetail;
        private System.Windows.Forms.TabPage tabPage1;
        private System.Windows.Forms.Splitter splitter1;
        private System.Windows.Forms.TabPage tabPage2;
        private UControlDataGrid dataGridViewRetail;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColItemCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColItemName;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColUnitName;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColQuantity;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColQuotePrice;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColPrice;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColAmount;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.ContextMenuStrip menuVisibleSetting;
        private System.Windows.Forms.ToolStripMenuItem menuColumnVisible;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanelRetail;
        private System.Windows.Forms.Label lblQuantityTitle;
        private System.Windows.Forms.Label lblQuantity;
        private System.Windows.Forms.Label lblAmount;
        private System.Windows.Forms.Label lblAmountTitle;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.Label lblQuantityTitle1;
        private System.Windows.Forms.Label lblQuantity1;
        private System.Windows.Forms.Label lblAmount1;
        private System.Windows.Forms.Label lblAmountTitle1;
    }
}
