namespace UFIDA.Retail.RetailReceipt {

	public partial class FormRetail: System.Windows.Forms.Form, UFIDA.Retail.Interfaces.ICheckableForm, UFIDA.Retail.Interfaces.IDataWindow {
		private void InitializeComponent(){
			components = new System.ComponentModel.Container();
			System.Windows.Forms.DataGridViewCellStyle c = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle e = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle i = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle p = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle s = new System.Windows.Forms.DataGridViewCellStyle();
			System.ComponentModel.ComponentResourceManager @as = new System.ComponentModel.ComponentResourceManager(typeof(FormRetail));
			GroupItemPick = new System.Windows.Forms.Panel();
			tabControlRight = new System.Windows.Forms.TabControl();
			tabItem = new System.Windows.Forms.TabPage();
			ItemSelect = new System.Windows.Forms.Panel();
			groupItemPicker = new System.Windows.Forms.Panel();
			tabPromotion = new System.Windows.Forms.TabPage();
			PromotionSelect = new System.Windows.Forms.Panel();
			RetailInfo = new System.Windows.Forms.Panel();
			panel5 = new System.Windows.Forms.Panel();
			ucRetailInfo = new UControlShowTextNew();
			panel1 = new System.Windows.Forms.Panel();
			bill_bottom = new System.Windows.Forms.Panel();
			btn_down = new System.Windows.Forms.FlowLayoutPanel();
			MainFrame = new System.Windows.Forms.Panel();
			panel4 = new System.Windows.Forms.Panel();
			GridViewPanel = new System.Windows.Forms.Panel();
			myGridView = new UControlDataGrid();
			GridDirectionPanel = new System.Windows.Forms.FlowLayoutPanel();
			btnGridRight = new UControlShortCutNew();
			btnGridLeft = new UControlShortCutNew();
			btnGridDown = new UControlShortCutNew();
			btnGridUp = new UControlShortCutNew();
			ItemInfoPanel = new System.Windows.Forms.Panel();
			tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
			label1 = new System.Windows.Forms.Label();
			ItemPanel = new System.Windows.Forms.FlowLayoutPanel();
			flowLayoutPanel2 = new System.Windows.Forms.FlowLayoutPanel();
			btnup1 = new UControlShortCutNew();
			btndown1 = new UControlShortCutNew();
			flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
			picItem = new System.Windows.Forms.PictureBox();
			PanelVipInfo = new System.Windows.Forms.Panel();
			headInfoPanel = new System.Windows.Forms.TableLayoutPanel();
			RowEditPanel = new System.Windows.Forms.Panel();
			RowBtnLeft = new System.Windows.Forms.FlowLayoutPanel();
			HeadPanel = new System.Windows.Forms.Panel();
			VIPPanel = new System.Windows.Forms.TableLayoutPanel();
			VipSearchTxt = new UFIDA.Retail.Components.URefControl();
			VIPCustNameLab = new UControlLabelInfo();
			VIPPoint = new UControlLabelInfo();
			vipCardCodeLab = new UControlLabelInfo();
			PicPanel = new System.Windows.Forms.FlowLayoutPanel();
			backgroundWorker1 = new System.ComponentModel.BackgroundWorker();
			backWorkerForOnLine = new System.ComponentModel.BackgroundWorker();
			top = new System.Windows.Forms.Panel();
			tableLayoutPanel2 = new System.Windows.Forms.TableLayoutPanel();
			StroeNamePanel = new System.Windows.Forms.Panel();
			topRightTop = new System.Windows.Forms.FlowLayoutPanel();
			SysDate = new System.Windows.Forms.Label();
			topRightDown = new System.Windows.Forms.FlowLayoutPanel();
			staPrintlab = new System.Windows.Forms.Label();
			StatusLab = new System.Windows.Forms.Label();
			topleft = new System.Windows.Forms.FlowLayoutPanel();
			LogoPic = new System.Windows.Forms.PictureBox();
			LeftPanel = new System.Windows.Forms.Panel();
			leftUp = new System.Windows.Forms.FlowLayoutPanel();
			leftDown = new System.Windows.Forms.FlowLayoutPanel();
			backgroundWorker2 = new System.ComponentModel.BackgroundWorker();
			search_down = new System.Windows.Forms.Panel();
			panel3 = new System.Windows.Forms.Panel();
			refItem = new UFIDA.Retail.Components.URefControl();
			VipSearchTxtBox = new UFIDA.Retail.Components.UTextInfo();
			VipSearchBtn = new UFIDA.Retail.Components.UButton();
			VIPLevel = new UControlLabelInfo();
			timer2 = new System.Windows.Forms.Timer(components);
			GroupItemPick.SuspendLayout();
			tabControlRight.SuspendLayout();
			tabItem.SuspendLayout();
			ItemSelect.SuspendLayout();
			tabPromotion.SuspendLayout();
			RetailInfo.SuspendLayout();
			bill_bottom.SuspendLayout();
			MainFrame.SuspendLayout();
			panel4.SuspendLayout();
			GridViewPanel.SuspendLayout();
			((System.ComponentModel.ISupportInitialize) myGridView).BeginInit();
			GridDirectionPanel.SuspendLayout();
			ItemInfoPanel.SuspendLayout();
			tableLayoutPanel1.SuspendLayout();
			flowLayoutPanel2.SuspendLayout();
			flowLayoutPanel1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize) picItem).BeginInit();
			PanelVipInfo.SuspendLayout();
			RowEditPanel.SuspendLayout();
			HeadPanel.SuspendLayout();
			top.SuspendLayout();
			tableLayoutPanel2.SuspendLayout();
			topRightTop.SuspendLayout();
			topRightDown.SuspendLayout();
			topleft.SuspendLayout();
			((System.ComponentModel.ISupportInitialize) LogoPic).BeginInit();
			LeftPanel.SuspendLayout();
			search_down.SuspendLayout();
			panel3.SuspendLayout();
			SuspendLayout();
			// 
			// GroupItemPick
			// 
			GroupItemPick.Controls.Add((System.Windows.Forms.Control) tabControlRight);
			GroupItemPick.Controls.Add((System.Windows.Forms.Control) RetailInfo);
			GroupItemPick.Dock = System.Windows.Forms.DockStyle.Right;
			GroupItemPick.Location = new System.Drawing.Point(424, 57);
			GroupItemPick.Name = "GroupItemPick";
			GroupItemPick.Size = new System.Drawing.Size(388, 555);
			GroupItemPick.TabIndex = 5;
			// 
			// tabControlRight
			// 
			tabControlRight.Controls.Add((System.Windows.Forms.Control) tabItem);
			tabControlRight.Controls.Add((System.Windows.Forms.Control) tabPromotion);
			tabControlRight.Dock = System.Windows.Forms.DockStyle.Fill;
			tabControlRight.DrawMode = System.Windows.Forms.TabDrawMode.OwnerDrawFixed;
			tabControlRight.Font = new System.Drawing.Font("微软雅黑", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			tabControlRight.ItemSize = new System.Drawing.Size(88, 26);
			tabControlRight.Location = new System.Drawing.Point(0, 0);
			tabControlRight.Margin = new System.Windows.Forms.Padding(0);
			tabControlRight.Name = "tabControlRight";
			tabControlRight.Padding = new System.Drawing.Point(0, 0);
			tabControlRight.SelectedIndex = 0;
			tabControlRight.Size = new System.Drawing.Size(388, 428);
			tabControlRight.SizeMode = System.Windows.Forms.TabSizeMode.Fixed;
			tabControlRight.TabIndex = 1;
			tabControlRight.DrawItem += new System.Windows.Forms.DrawItemEventHandler(tabControlRight_DrawItem);
			tabControlRight.SelectedIndexChanged += new System.EventHandler(tabControlRight_SelectedIndexChanged);
			// 
			// tabItem
			// 
			tabItem.BackColor = System.Drawing.Color.Maroon;
			tabItem.Controls.Add((System.Windows.Forms.Control) ItemSelect);
			tabItem.Location = new System.Drawing.Point(4, 30);
			tabItem.Margin = new System.Windows.Forms.Padding(0);
			tabItem.Name = "tabItem";
			tabItem.Size = new System.Drawing.Size(380, 394);
			tabItem.TabIndex = 0;
			tabItem.Text = "商 品 ";
			tabItem.UseVisualStyleBackColor = true;
			// 
			// ItemSelect
			// 
			ItemSelect.BackColor = System.Drawing.Color.White;
			ItemSelect.Controls.Add((System.Windows.Forms.Control) groupItemPicker);
			ItemSelect.Dock = System.Windows.Forms.DockStyle.Fill;
			ItemSelect.Location = new System.Drawing.Point(0, 0);
			ItemSelect.Margin = new System.Windows.Forms.Padding(0);
			ItemSelect.Name = "ItemSelect";
			ItemSelect.Size = new System.Drawing.Size(380, 394);
			ItemSelect.TabIndex = 8;
			// 
			// groupItemPicker
			// 
			groupItemPicker.AutoScroll = true;
			groupItemPicker.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (201)))), ((int) (((byte) (229)))), ((int) (((byte) (251)))));
			groupItemPicker.Dock = System.Windows.Forms.DockStyle.Fill;
			groupItemPicker.Location = new System.Drawing.Point(0, 0);
			groupItemPicker.Margin = new System.Windows.Forms.Padding(0);
			groupItemPicker.Name = "groupItemPicker";
			groupItemPicker.Size = new System.Drawing.Size(380, 394);
			groupItemPicker.TabIndex = 10;
			// 
			// tabPromotion
			// 
			tabPromotion.Controls.Add((System.Windows.Forms.Control) PromotionSelect);
			tabPromotion.Location = new System.Drawing.Point(4, 30);
			tabPromotion.Name = "tabPromotion";
			tabPromotion.Size = new System.Drawing.Size(380, 394);
			tabPromotion.TabIndex = 1;
			tabPromotion.Text = "促销活动";
			tabPromotion.UseVisualStyleBackColor = true;
			// 
			// PromotionSelect
			// 
			PromotionSelect.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (201)))), ((int) (((byte) (229)))), ((int) (((byte) (251)))));
			PromotionSelect.Dock = System.Windows.Forms.DockStyle.Fill;
			PromotionSelect.Location = new System.Drawing.Point(0, 0);
			PromotionSelect.Name = "PromotionSelect";
			PromotionSelect.Size = new System.Drawing.Size(380, 394);
			PromotionSelect.TabIndex = 9;
			// 
			// RetailInfo
			// 
			RetailInfo.BackColor = System.Drawing.Color.White;
			RetailInfo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
			RetailInfo.Controls.Add((System.Windows.Forms.Control) panel5);
			RetailInfo.Controls.Add((System.Windows.Forms.Control) ucRetailInfo);
			RetailInfo.Controls.Add((System.Windows.Forms.Control) panel1);
			RetailInfo.Dock = System.Windows.Forms.DockStyle.Bottom;
			RetailInfo.Location = new System.Drawing.Point(0, 428);
			RetailInfo.Name = "RetailInfo";
			RetailInfo.Size = new System.Drawing.Size(388, 127);
			RetailInfo.TabIndex = 0;
			// 
			// panel5
			// 
			panel5.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			panel5.Dock = System.Windows.Forms.DockStyle.Left;
			panel5.Location = new System.Drawing.Point(0, 0);
			panel5.Name = "panel5";
			panel5.Size = new System.Drawing.Size(5, 127);
			panel5.TabIndex = 2;
			// 
			// ucRetailInfo
			// 
			ucRetailInfo.BackColor = System.Drawing.Color.Transparent;
			ucRetailInfo.Cursor = System.Windows.Forms.Cursors.Default;
			ucRetailInfo.DarkColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			ucRetailInfo.DiscountMoney = 0.0D;
			ucRetailInfo.Dock = System.Windows.Forms.DockStyle.Fill;
			ucRetailInfo.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			ucRetailInfo.ForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (254)))), ((int) (((byte) (151)))), ((int) (((byte) (17)))));
			ucRetailInfo.FormateForMoney = "#0.00";
			ucRetailInfo.FormateForQuantity = "#0.00";
			ucRetailInfo.LightColor = System.Drawing.Color.Black;
			ucRetailInfo.Location = new System.Drawing.Point(0, 0);
			ucRetailInfo.Margin = new System.Windows.Forms.Padding(0);
			ucRetailInfo.Money = 0.0D;
			ucRetailInfo.Name = "ucRetailInfo";
			ucRetailInfo.Quantity = 0.0D;
			ucRetailInfo.Size = new System.Drawing.Size(297, 127);
			ucRetailInfo.TabIndex = 0;
			ucRetailInfo.TabStop = false;
			ucRetailInfo.TextFont = new System.Drawing.Font("微软雅黑", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			ucRetailInfo.TotalMoney = 0.0D;
			// 
			// panel1
			// 
			panel1.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (242)))), ((int) (((byte) (246)))), ((int) (((byte) (252)))));
			panel1.Dock = System.Windows.Forms.DockStyle.Right;
			panel1.Location = new System.Drawing.Point(297, 0);
			panel1.Name = "panel1";
			panel1.Padding = new System.Windows.Forms.Padding(0, 0, 3, 0);
			panel1.Size = new System.Drawing.Size(91, 127);
			panel1.TabIndex = 1;
			// 
			// bill_bottom
			// 
			bill_bottom.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			bill_bottom.Controls.Add((System.Windows.Forms.Control) btn_down);
			bill_bottom.Dock = System.Windows.Forms.DockStyle.Bottom;
			bill_bottom.Location = new System.Drawing.Point(60, 551);
			bill_bottom.Name = "bill_bottom";
			bill_bottom.Size = new System.Drawing.Size(364, 61);
			bill_bottom.TabIndex = 2;
			// 
			// btn_down
			// 
			btn_down.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			btn_down.Dock = System.Windows.Forms.DockStyle.Bottom;
			btn_down.Location = new System.Drawing.Point(0, 0);
			btn_down.Name = "btn_down";
			btn_down.Padding = new System.Windows.Forms.Padding(6, 8, 0, 10);
			btn_down.Size = new System.Drawing.Size(364, 61);
			btn_down.TabIndex = 0;
			// 
			// MainFrame
			// 
			MainFrame.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			MainFrame.Controls.Add((System.Windows.Forms.Control) panel4);
			MainFrame.Controls.Add((System.Windows.Forms.Control) PanelVipInfo);
			MainFrame.Controls.Add((System.Windows.Forms.Control) RowEditPanel);
			MainFrame.Controls.Add((System.Windows.Forms.Control) HeadPanel);
			MainFrame.Dock = System.Windows.Forms.DockStyle.Fill;
			MainFrame.Location = new System.Drawing.Point(60, 57);
			MainFrame.Name = "MainFrame";
			MainFrame.Padding = new System.Windows.Forms.Padding(1);
			MainFrame.Size = new System.Drawing.Size(364, 444);
			MainFrame.TabIndex = 6;
			MainFrame.Paint += new System.Windows.Forms.PaintEventHandler(MainFrame_Paint);
			// 
			// panel4
			// 
			panel4.Controls.Add((System.Windows.Forms.Control) GridViewPanel);
			panel4.Controls.Add((System.Windows.Forms.Control) ItemInfoPanel);
			panel4.Dock = System.Windows.Forms.DockStyle.Fill;
			panel4.Location = new System.Drawing.Point(1, 103);
			panel4.Name = "panel4";
			panel4.Padding = new System.Windows.Forms.Padding(6, 4, 5, 0);
			panel4.Size = new System.Drawing.Size(362, 340);
			panel4.TabIndex = 8;
			// 
			// GridViewPanel
			// 
			GridViewPanel.BackColor = System.Drawing.Color.White;
			GridViewPanel.Controls.Add((System.Windows.Forms.Control) myGridView);
			GridViewPanel.Controls.Add((System.Windows.Forms.Control) GridDirectionPanel);
			GridViewPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			GridViewPanel.Location = new System.Drawing.Point(196, 4);
			GridViewPanel.Name = "GridViewPanel";
			GridViewPanel.Size = new System.Drawing.Size(161, 336);
			GridViewPanel.TabIndex = 9;
			// 
			// myGridView
			// 
			myGridView.AllowUserToAddRows = false;
			myGridView.AllowUserToDeleteRows = false;
			myGridView.AllowUserToOrderColumns = true;
			myGridView.AllowUserToResizeRows = false;
			c.BackColor = System.Drawing.Color.White;
			c.SelectionBackColor = System.Drawing.Color.FromArgb(((int) (((byte) (250)))), ((int) (((byte) (246)))), ((int) (((byte) (215)))));
			c.SelectionForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (13)))), ((int) (((byte) (88)))), ((int) (((byte) (163)))));
			myGridView.AlternatingRowsDefaultCellStyle = c;
			myGridView.BackgroundColor = System.Drawing.Color.White;
			myGridView.BorderStyle = System.Windows.Forms.BorderStyle.None;
			myGridView.ColumnHeaderBackgroudImage = null;
			myGridView.ColumnHeaderBorderBottomColor = System.Drawing.Color.Black;
			myGridView.ColumnHeaderBorderRightColor = System.Drawing.Color.White;
			e.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
			e.BackColor = System.Drawing.Color.White;
			e.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			e.ForeColor = System.Drawing.Color.Black;
			e.SelectionBackColor = System.Drawing.Color.FromArgb(((int) (((byte) (250)))), ((int) (((byte) (246)))), ((int) (((byte) (215)))));
			e.SelectionForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (13)))), ((int) (((byte) (88)))), ((int) (((byte) (163)))));
			e.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
			myGridView.ColumnHeadersDefaultCellStyle = e;
			myGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
			myGridView.CurrentRowIndex = - 1;
			i.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			i.BackColor = System.Drawing.Color.White;
			i.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			i.ForeColor = System.Drawing.Color.Black;
			i.SelectionBackColor = System.Drawing.Color.FromArgb(((int) (((byte) (250)))), ((int) (((byte) (246)))), ((int) (((byte) (215)))));
			i.SelectionForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (13)))), ((int) (((byte) (88)))), ((int) (((byte) (163)))));
			i.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
			myGridView.DefaultCellStyle = i;
			myGridView.Dock = System.Windows.Forms.DockStyle.Fill;
			myGridView.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
			myGridView.EnableHeadersVisualStyles = false;
			myGridView.GridColor = System.Drawing.Color.FromArgb(((int) (((byte) (226)))), ((int) (((byte) (226)))), ((int) (((byte) (226)))));
			myGridView.IsFormRetail = true;
			myGridView.IsShowRowHead = true;
			myGridView.Location = new System.Drawing.Point(0, 0);
			myGridView.MultiSelect = false;
			myGridView.Name = "myGridView";
			myGridView.ReadOnly = true;
			myGridView.RowCellHighLightBackgroundImage = null;
			myGridView.RowHeaderBackgroundImage = null;
			myGridView.RowHeaderBorderBottomColor = System.Drawing.Color.Black;
			myGridView.RowHeaderFont = new System.Drawing.Font("微软雅黑", 9F);
			myGridView.RowHeaderForeColor = System.Drawing.Color.Black;
			myGridView.RowHeaderHighLightBackgroundImage = null;
			p.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			p.BackColor = System.Drawing.Color.White;
			p.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			p.ForeColor = System.Drawing.Color.Black;
			p.SelectionBackColor = System.Drawing.Color.FromArgb(((int) (((byte) (250)))), ((int) (((byte) (246)))), ((int) (((byte) (215)))));
			p.SelectionForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (13)))), ((int) (((byte) (88)))), ((int) (((byte) (163)))));
			p.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
			myGridView.RowHeadersDefaultCellStyle = p;
			myGridView.RowHeadersWidth = 40;
			myGridView.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
			s.BackColor = System.Drawing.Color.White;
			s.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			s.ForeColor = System.Drawing.Color.Black;
			s.NullValue = null;
			s.SelectionBackColor = System.Drawing.Color.FromArgb(((int) (((byte) (250)))), ((int) (((byte) (246)))), ((int) (((byte) (215)))));
			s.SelectionForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (13)))), ((int) (((byte) (88)))), ((int) (((byte) (163)))));
			s.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
			myGridView.RowsDefaultCellStyle = s;
			myGridView.RowTemplate.Height = 23;
			myGridView.ScrollBars = System.Windows.Forms.ScrollBars.Horizontal;
			myGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
			myGridView.Size = new System.Drawing.Size(161, 294);
			myGridView.TabIndex = 3;
			myGridView.CurrentCellChanged += new System.EventHandler(myGridView_CurrentCellChanged);
			myGridView.SelectionChanged += new System.EventHandler(myGridView_SelectionChanged);
			// 
			// GridDirectionPanel
			// 
			GridDirectionPanel.Controls.Add((System.Windows.Forms.Control) btnGridRight);
			GridDirectionPanel.Controls.Add((System.Windows.Forms.Control) btnGridLeft);
			GridDirectionPanel.Controls.Add((System.Windows.Forms.Control) btnGridDown);
			GridDirectionPanel.Controls.Add((System.Windows.Forms.Control) btnGridUp);
			GridDirectionPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
			GridDirectionPanel.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
			GridDirectionPanel.Location = new System.Drawing.Point(0, 294);
			GridDirectionPanel.Name = "GridDirectionPanel";
			GridDirectionPanel.Padding = new System.Windows.Forms.Padding(0, 0, 4, 0);
			GridDirectionPanel.Size = new System.Drawing.Size(161, 42);
			GridDirectionPanel.TabIndex = 8;
			GridDirectionPanel.Visible = false;
			// 
			// btnGridRight
			// 
			btnGridRight.AutoSizeWithBackgroudImage = true;
			btnGridRight.BorderColor = System.Drawing.SystemColors.ControlText;
			btnGridRight.BorderSize = 1;
			btnGridRight.ButtonMargin = 1;
			btnGridRight.DialogResult = System.Windows.Forms.DialogResult.None;
			btnGridRight.DisableBackColor = System.Drawing.SystemColors.Control;
			btnGridRight.DisableBorderColor = System.Drawing.SystemColors.Control;
			btnGridRight.DisabledBackgroundImage = null;
			btnGridRight.DisabledForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (173)))), ((int) (((byte) (173)))), ((int) (((byte) (173)))));
			btnGridRight.DisableForeColor = System.Drawing.SystemColors.ControlText;
			btnGridRight.GroupName = "";
			btnGridRight.HightLightBackColor = System.Drawing.SystemColors.Control;
			btnGridRight.HightLightBackgroundImage = null;
			btnGridRight.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
			btnGridRight.HightLightFont = new System.Drawing.Font("微软雅黑", 9F);
			btnGridRight.HightLightForeColor = System.Drawing.SystemColors.ControlText;
			btnGridRight.Image = null;
			btnGridRight.IsHightLight = false;
			btnGridRight.IsLinearGradientBack = false;
			btnGridRight.IsRoundCorner = false;
			btnGridRight.KeyText = "";
			btnGridRight.LinearGradientFrontColor = System.Drawing.Color.White;
			btnGridRight.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			btnGridRight.LinearGradientScale = 1F;
			btnGridRight.Location = new System.Drawing.Point(131, 3);
			btnGridRight.Margin = new System.Windows.Forms.Padding(6, 3, 6, 0);
			btnGridRight.MouseDownBackColor = System.Drawing.SystemColors.Control;
			btnGridRight.MouseDownBackgroundImage = null;
			btnGridRight.MouseDownBorderColor = System.Drawing.SystemColors.Control;
			btnGridRight.MouseDownFont = new System.Drawing.Font("微软雅黑", 9F);
			btnGridRight.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
			btnGridRight.MouseEnterBackgroundImage = null;
			btnGridRight.Name = "btnGridRight";
			btnGridRight.Node = null;
			btnGridRight.Padding = new System.Windows.Forms.Padding(0, 0, 4, 0);
			btnGridRight.Size = new System.Drawing.Size(20, 20);
			btnGridRight.TabIndex = 3;
			btnGridRight.TabStop = false;
			btnGridRight.TextImagePadding = 0;
			btnGridRight.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
			btnGridRight.TextWrap = true;
			btnGridRight.Title = "";
			btnGridRight.TitleFont = new System.Drawing.Font("微软雅黑", 9F);
			btnGridRight.ToolTips = "";
			btnGridRight.Type = "";
			btnGridRight.Visible = false;
			btnGridRight.VKCode = ((short) (0));
			btnGridRight.DoubleClick += new System.EventHandler(btnGrid_Click);
			btnGridRight.Click += new System.EventHandler(btnGrid_Click);
			// 
			// btnGridLeft
			// 
			btnGridLeft.AutoSizeWithBackgroudImage = true;
			btnGridLeft.BorderColor = System.Drawing.SystemColors.ControlText;
			btnGridLeft.BorderSize = 1;
			btnGridLeft.ButtonMargin = 1;
			btnGridLeft.DialogResult = System.Windows.Forms.DialogResult.None;
			btnGridLeft.DisableBackColor = System.Drawing.SystemColors.Control;
			btnGridLeft.DisableBorderColor = System.Drawing.SystemColors.Control;
			btnGridLeft.DisabledBackgroundImage = null;
			btnGridLeft.DisabledForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (173)))), ((int) (((byte) (173)))), ((int) (((byte) (173)))));
			btnGridLeft.DisableForeColor = System.Drawing.SystemColors.ControlText;
			btnGridLeft.GroupName = "";
			btnGridLeft.HightLightBackColor = System.Drawing.SystemColors.Control;
			btnGridLeft.HightLightBackgroundImage = null;
			btnGridLeft.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
			btnGridLeft.HightLightFont = new System.Drawing.Font("微软雅黑", 9F);
			btnGridLeft.HightLightForeColor = System.Drawing.SystemColors.ControlText;
			btnGridLeft.Image = null;
			btnGridLeft.IsHightLight = false;
			btnGridLeft.IsLinearGradientBack = false;
			btnGridLeft.IsRoundCorner = false;
			btnGridLeft.KeyText = "";
			btnGridLeft.LinearGradientFrontColor = System.Drawing.Color.White;
			btnGridLeft.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			btnGridLeft.LinearGradientScale = 1F;
			btnGridLeft.Location = new System.Drawing.Point(99, 3);
			btnGridLeft.Margin = new System.Windows.Forms.Padding(6, 3, 6, 0);
			btnGridLeft.MouseDownBackColor = System.Drawing.SystemColors.Control;
			btnGridLeft.MouseDownBackgroundImage = null;
			btnGridLeft.MouseDownBorderColor = System.Drawing.SystemColors.Control;
			btnGridLeft.MouseDownFont = new System.Drawing.Font("微软雅黑", 9F);
			btnGridLeft.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
			btnGridLeft.MouseEnterBackgroundImage = null;
			btnGridLeft.Name = "btnGridLeft";
			btnGridLeft.Node = null;
			btnGridLeft.Size = new System.Drawing.Size(20, 20);
			btnGridLeft.TabIndex = 2;
			btnGridLeft.TabStop = false;
			btnGridLeft.TextImagePadding = 0;
			btnGridLeft.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
			btnGridLeft.TextWrap = true;
			btnGridLeft.Title = "";
			btnGridLeft.TitleFont = new System.Drawing.Font("微软雅黑", 9F);
			btnGridLeft.ToolTips = "";
			btnGridLeft.Type = "";
			btnGridLeft.Visible = false;
			btnGridLeft.VKCode = ((short) (0));
			btnGridLeft.DoubleClick += new System.EventHandler(btnGrid_Click);
			btnGridLeft.Click += new System.EventHandler(btnGrid_Click);
			// 
			// btnGridDown
			// 
			btnGridDown.AutoSizeWithBackgroudImage = true;
			btnGridDown.BorderColor = System.Drawing.SystemColors.ControlText;
			btnGridDown.BorderSize = 1;
			btnGridDown.ButtonMargin = 1;
			btnGridDown.DialogResult = System.Windows.Forms.DialogResult.None;
			btnGridDown.DisableBackColor = System.Drawing.SystemColors.Control;
			btnGridDown.DisableBorderColor = System.Drawing.SystemColors.Control;
			btnGridDown.DisabledBackgroundImage = null;
			btnGridDown.DisabledForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (173)))), ((int) (((byte) (173)))), ((int) (((byte) (173)))));
			btnGridDown.DisableForeColor = System.Drawing.SystemColors.ControlText;
			btnGridDown.GroupName = "";
			btnGridDown.HightLightBackColor = System.Drawing.SystemColors.Control;
			btnGridDown.HightLightBackgroundImage = null;
			btnGridDown.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
			btnGridDown.HightLightFont = new System.Drawing.Font("微软雅黑", 9F);
			btnGridDown.HightLightForeColor = System.Drawing.SystemColors.ControlText;
			btnGridDown.Image = null;
			btnGridDown.IsHightLight = false;
			btnGridDown.IsLinearGradientBack = false;
			btnGridDown.IsRoundCorner = false;
			btnGridDown.KeyText = "";
			btnGridDown.LinearGradientFrontColor = System.Drawing.Color.White;
			btnGridDown.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			btnGridDown.LinearGradientScale = 1F;
			btnGridDown.Location = new System.Drawing.Point(67, 3);
			btnGridDown.Margin = new System.Windows.Forms.Padding(6, 3, 6, 0);
			btnGridDown.MouseDownBackColor = System.Drawing.SystemColors.Control;
			btnGridDown.MouseDownBackgroundImage = null;
			btnGridDown.MouseDownBorderColor = System.Drawing.SystemColors.Control;
			btnGridDown.MouseDownFont = new System.Drawing.Font("微软雅黑", 9F);
			btnGridDown.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
			btnGridDown.MouseEnterBackgroundImage = null;
			btnGridDown.Name = "btnGridDown";
			btnGridDown.Node = null;
			btnGridDown.Size = new System.Drawing.Size(20, 20);
			btnGridDown.TabIndex = 0;
			btnGridDown.TabStop = false;
			btnGridDown.TextImagePadding = 0;
			btnGridDown.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
			btnGridDown.TextWrap = true;
			btnGridDown.Title = "";
			btnGridDown.TitleFont = new System.Drawing.Font("微软雅黑", 9F);
			btnGridDown.ToolTips = "";
			btnGridDown.Type = "";
			btnGridDown.Visible = false;
			btnGridDown.VKCode = ((short) (0));
			btnGridDown.DoubleClick += new System.EventHandler(btnGrid_Click);
			btnGridDown.Click += new System.EventHandler(btnGrid_Click);
			// 
			// btnGridUp
			// 
			btnGridUp.AutoSizeWithBackgroudImage = true;
			btnGridUp.BorderColor = System.Drawing.SystemColors.ControlText;
			btnGridUp.BorderSize = 1;
			btnGridUp.ButtonMargin = 1;
			btnGridUp.DialogResult = System.Windows.Forms.DialogResult.None;
			btnGridUp.DisableBackColor = System.Drawing.SystemColors.Control;
			btnGridUp.DisableBorderColor = System.Drawing.SystemColors.Control;
			btnGridUp.DisabledBackgroundImage = null;
			btnGridUp.DisabledForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (173)))), ((int) (((byte) (173)))), ((int) (((byte) (173)))));
			btnGridUp.DisableForeColor = System.Drawing.SystemColors.ControlText;
			btnGridUp.GroupName = "";
			btnGridUp.HightLightBackColor = System.Drawing.SystemColors.Control;
			btnGridUp.HightLightBackgroundImage = null;
			btnGridUp.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
			btnGridUp.HightLightFont = new System.Drawing.Font("微软雅黑", 9F);
			btnGridUp.HightLightForeColor = System.Drawing.SystemColors.ControlText;
			btnGridUp.Image = null;
			btnGridUp.IsHightLight = false;
			btnGridUp.IsLinearGradientBack = false;
			btnGridUp.IsRoundCorner = false;
			btnGridUp.KeyText = "";
			btnGridUp.LinearGradientFrontColor = System.Drawing.Color.White;
			btnGridUp.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			btnGridUp.LinearGradientScale = 1F;
			btnGridUp.Location = new System.Drawing.Point(35, 3);
			btnGridUp.Margin = new System.Windows.Forms.Padding(0, 3, 6, 0);
			btnGridUp.MouseDownBackColor = System.Drawing.SystemColors.Control;
			btnGridUp.MouseDownBackgroundImage = null;
			btnGridUp.MouseDownBorderColor = System.Drawing.SystemColors.Control;
			btnGridUp.MouseDownFont = new System.Drawing.Font("微软雅黑", 9F);
			btnGridUp.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
			btnGridUp.MouseEnterBackgroundImage = null;
			btnGridUp.Name = "btnGridUp";
			btnGridUp.Node = null;
			btnGridUp.Size = new System.Drawing.Size(20, 20);
			btnGridUp.TabIndex = 1;
			btnGridUp.TabStop = false;
			btnGridUp.TextImagePadding = 0;
			btnGridUp.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
			btnGridUp.TextWrap = true;
			btnGridUp.Title = "";
			btnGridUp.TitleFont = new System.Drawing.Font("微软雅黑", 9F);
			btnGridUp.ToolTips = "";
			btnGridUp.Type = "";
			btnGridUp.Visible = false;
			btnGridUp.VKCode = ((short) (0));
			btnGridUp.DoubleClick += new System.EventHandler(btnGrid_Click);
			btnGridUp.Click += new System.EventHandler(btnGrid_Click);
			// 
			// ItemInfoPanel
			// 
			ItemInfoPanel.BackColor = System.Drawing.Color.White;
			ItemInfoPanel.Controls.Add((System.Windows.Forms.Control) tableLayoutPanel1);
			ItemInfoPanel.Controls.Add((System.Windows.Forms.Control) ItemPanel);
			ItemInfoPanel.Controls.Add((System.Windows.Forms.Control) flowLayoutPanel2);
			ItemInfoPanel.Controls.Add((System.Windows.Forms.Control) flowLayoutPanel1);
			ItemInfoPanel.Dock = System.Windows.Forms.DockStyle.Left;
			ItemInfoPanel.Location = new System.Drawing.Point(6, 4);
			ItemInfoPanel.Name = "ItemInfoPanel";
			ItemInfoPanel.Padding = new System.Windows.Forms.Padding(1);
			ItemInfoPanel.Size = new System.Drawing.Size(190, 336);
			ItemInfoPanel.TabIndex = 1;
			ItemInfoPanel.Paint += new System.Windows.Forms.PaintEventHandler(ItemInfoPanel_Paint);
			// 
			// tableLayoutPanel1
			// 
			tableLayoutPanel1.BackColor = System.Drawing.Color.Transparent;
			tableLayoutPanel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
			tableLayoutPanel1.ColumnCount = 1;
			tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
			tableLayoutPanel1.Controls.Add((System.Windows.Forms.Control) label1, 0, 0);
			tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top;
			tableLayoutPanel1.ForeColor = System.Drawing.Color.Black;
			tableLayoutPanel1.Location = new System.Drawing.Point(1, 1);
			tableLayoutPanel1.Name = "tableLayoutPanel1";
			tableLayoutPanel1.RowCount = 1;
			tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
			tableLayoutPanel1.Size = new System.Drawing.Size(188, 299);
			tableLayoutPanel1.TabIndex = 0;
			// 
			// label1
			// 
			label1.AutoSize = true;
			label1.Font = new System.Drawing.Font("微软雅黑", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			label1.ForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (254)))), ((int) (((byte) (151)))), ((int) (((byte) (17)))));
			label1.Location = new System.Drawing.Point(3, 0);
			label1.Name = "label1";
			label1.Padding = new System.Windows.Forms.Padding(5, 200, 0, 0);
			label1.Size = new System.Drawing.Size(179, 238);
			label1.TabIndex = 0;
			label1.Text = "选中某个商品，将展示该商品的详细信息……";
			// 
			// ItemPanel
			// 
			ItemPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			ItemPanel.Location = new System.Drawing.Point(1, 1);
			ItemPanel.Margin = new System.Windows.Forms.Padding(0);
			ItemPanel.Name = "ItemPanel";
			ItemPanel.Size = new System.Drawing.Size(188, 148);
			ItemPanel.TabIndex = 5;
			ItemPanel.Visible = false;
			// 
			// flowLayoutPanel2
			// 
			flowLayoutPanel2.BackColor = System.Drawing.Color.White;
			flowLayoutPanel2.Controls.Add((System.Windows.Forms.Control) btnup1);
			flowLayoutPanel2.Controls.Add((System.Windows.Forms.Control) btndown1);
			flowLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Bottom;
			flowLayoutPanel2.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
			flowLayoutPanel2.Location = new System.Drawing.Point(1, 149);
			flowLayoutPanel2.Name = "flowLayoutPanel2";
			flowLayoutPanel2.Size = new System.Drawing.Size(188, 45);
			flowLayoutPanel2.TabIndex = 8;
			flowLayoutPanel2.Visible = false;
			// 
			// btnup1
			// 
			btnup1.AutoSizeWithBackgroudImage = true;
			btnup1.BorderColor = System.Drawing.SystemColors.ControlText;
			btnup1.BorderSize = 1;
			btnup1.ButtonMargin = 1;
			btnup1.DialogResult = System.Windows.Forms.DialogResult.None;
			btnup1.DisableBackColor = System.Drawing.SystemColors.Control;
			btnup1.DisableBorderColor = System.Drawing.SystemColors.Control;
			btnup1.DisabledBackgroundImage = null;
			btnup1.DisabledForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (173)))), ((int) (((byte) (173)))), ((int) (((byte) (173)))));
			btnup1.DisableForeColor = System.Drawing.SystemColors.ControlText;
			btnup1.GroupName = "";
			btnup1.HightLightBackColor = System.Drawing.SystemColors.Control;
			btnup1.HightLightBackgroundImage = null;
			btnup1.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
			btnup1.HightLightFont = new System.Drawing.Font("微软雅黑", 9F);
			btnup1.HightLightForeColor = System.Drawing.SystemColors.ControlText;
			btnup1.Image = null;
			btnup1.IsHightLight = false;
			btnup1.IsLinearGradientBack = false;
			btnup1.IsRoundCorner = false;
			btnup1.KeyText = "";
			btnup1.LinearGradientFrontColor = System.Drawing.Color.White;
			btnup1.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			btnup1.LinearGradientScale = 1F;
			btnup1.Location = new System.Drawing.Point(148, 3);
			btnup1.Margin = new System.Windows.Forms.Padding(0, 3, 3, 3);
			btnup1.MouseDownBackColor = System.Drawing.SystemColors.Control;
			btnup1.MouseDownBackgroundImage = null;
			btnup1.MouseDownBorderColor = System.Drawing.SystemColors.Control;
			btnup1.MouseDownFont = new System.Drawing.Font("微软雅黑", 9F);
			btnup1.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
			btnup1.MouseEnterBackgroundImage = null;
			btnup1.Name = "btnup1";
			btnup1.Node = null;
			btnup1.Size = new System.Drawing.Size(37, 37);
			btnup1.TabIndex = 2;
			btnup1.TextImagePadding = 0;
			btnup1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
			btnup1.TextWrap = true;
			btnup1.Title = "";
			btnup1.TitleFont = new System.Drawing.Font("微软雅黑", 9F);
			btnup1.ToolTips = "";
			btnup1.Type = "";
			btnup1.VKCode = ((short) (0));
			btnup1.Click += new System.EventHandler(btnup1_Click);
			// 
			// btndown1
			// 
			btndown1.AutoSizeWithBackgroudImage = true;
			btndown1.BorderColor = System.Drawing.SystemColors.ControlText;
			btndown1.BorderSize = 1;
			btndown1.ButtonMargin = 1;
			btndown1.DialogResult = System.Windows.Forms.DialogResult.None;
			btndown1.DisableBackColor = System.Drawing.SystemColors.Control;
			btndown1.DisableBorderColor = System.Drawing.SystemColors.Control;
			btndown1.DisabledBackgroundImage = null;
			btndown1.DisabledForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (173)))), ((int) (((byte) (173)))), ((int) (((byte) (173)))));
			btndown1.DisableForeColor = System.Drawing.SystemColors.ControlText;
			btndown1.GroupName = "";
			btndown1.HightLightBackColor = System.Drawing.SystemColors.Control;
			btndown1.HightLightBackgroundImage = null;
			btndown1.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
			btndown1.HightLightFont = new System.Drawing.Font("微软雅黑", 9F);
			btndown1.HightLightForeColor = System.Drawing.SystemColors.ControlText;
			btndown1.Image = null;
			btndown1.IsHightLight = false;
			btndown1.IsLinearGradientBack = false;
			btndown1.IsRoundCorner = false;
			btndown1.KeyText = "";
			btndown1.LinearGradientFrontColor = System.Drawing.Color.White;
			btndown1.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			btndown1.LinearGradientScale = 1F;
			btndown1.Location = new System.Drawing.Point(108, 3);
			btndown1.MouseDownBackColor = System.Drawing.SystemColors.Control;
			btndown1.MouseDownBackgroundImage = null;
			btndown1.MouseDownBorderColor = System.Drawing.SystemColors.Control;
			btndown1.MouseDownFont = new System.Drawing.Font("微软雅黑", 9F);
			btndown1.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
			btndown1.MouseEnterBackgroundImage = null;
			btndown1.Name = "btndown1";
			btndown1.Node = null;
			btndown1.Size = new System.Drawing.Size(37, 37);
			btndown1.TabIndex = 3;
			btndown1.TextImagePadding = 0;
			btndown1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
			btndown1.TextWrap = true;
			btndown1.Title = "";
			btndown1.TitleFont = new System.Drawing.Font("微软雅黑", 9F);
			btndown1.ToolTips = "";
			btndown1.Type = "";
			btndown1.VKCode = ((short) (0));
			btndown1.Click += new System.EventHandler(btndown1_Click);
			// 
			// flowLayoutPanel1
			// 
			flowLayoutPanel1.BackColor = System.Drawing.Color.White;
			flowLayoutPanel1.Controls.Add((System.Windows.Forms.Control) picItem);
			flowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom;
			flowLayoutPanel1.Location = new System.Drawing.Point(1, 194);
			flowLayoutPanel1.Name = "flowLayoutPanel1";
			flowLayoutPanel1.Size = new System.Drawing.Size(188, 141);
			flowLayoutPanel1.TabIndex = 0;
			flowLayoutPanel1.Visible = false;
			// 
			// picItem
			// 
			picItem.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
			picItem.Location = new System.Drawing.Point(20, 10);
			picItem.Margin = new System.Windows.Forms.Padding(20, 10, 15, 0);
			picItem.Name = "picItem";
			picItem.Size = new System.Drawing.Size(148, 127);
			picItem.TabIndex = 0;
			picItem.TabStop = false;
			picItem.Paint += new System.Windows.Forms.PaintEventHandler(picItem_Paint);
			// 
			// PanelVipInfo
			// 
			PanelVipInfo.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			PanelVipInfo.Controls.Add((System.Windows.Forms.Control) headInfoPanel);
			PanelVipInfo.Dock = System.Windows.Forms.DockStyle.Top;
			PanelVipInfo.Location = new System.Drawing.Point(1, 67);
			PanelVipInfo.Margin = new System.Windows.Forms.Padding(2);
			PanelVipInfo.Name = "PanelVipInfo";
			PanelVipInfo.Padding = new System.Windows.Forms.Padding(1);
			PanelVipInfo.Size = new System.Drawing.Size(362, 36);
			PanelVipInfo.TabIndex = 4;
			PanelVipInfo.Paint += new System.Windows.Forms.PaintEventHandler(PanelVipInfo_Paint);
			// 
			// headInfoPanel
			// 
			headInfoPanel.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			headInfoPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 360F));
			headInfoPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			headInfoPanel.Location = new System.Drawing.Point(1, 1);
			headInfoPanel.Margin = new System.Windows.Forms.Padding(2);
			headInfoPanel.Name = "headInfoPanel";
			headInfoPanel.RightToLeft = System.Windows.Forms.RightToLeft.No;
			headInfoPanel.RowCount = 1;
			headInfoPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			headInfoPanel.Size = new System.Drawing.Size(360, 34);
			headInfoPanel.TabIndex = 0;
			// 
			// RowEditPanel
			// 
			RowEditPanel.Controls.Add((System.Windows.Forms.Control) RowBtnLeft);
			RowEditPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
			RowEditPanel.Location = new System.Drawing.Point(1, 443);
			RowEditPanel.Name = "RowEditPanel";
			RowEditPanel.Padding = new System.Windows.Forms.Padding(1);
			RowEditPanel.Size = new System.Drawing.Size(362, 0);
			RowEditPanel.TabIndex = 5;
			RowEditPanel.Visible = false;
			RowEditPanel.Paint += new System.Windows.Forms.PaintEventHandler(RowEditPanel_Paint);
			// 
			// RowBtnLeft
			// 
			RowBtnLeft.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			RowBtnLeft.Dock = System.Windows.Forms.DockStyle.Fill;
			RowBtnLeft.Location = new System.Drawing.Point(1, 1);
			RowBtnLeft.Name = "RowBtnLeft";
			RowBtnLeft.Padding = new System.Windows.Forms.Padding(6, 0, 0, 0);
			RowBtnLeft.Size = new System.Drawing.Size(360, 0);
			RowBtnLeft.TabIndex = 0;
			RowBtnLeft.Visible = false;
			// 
			// HeadPanel
			// 
			HeadPanel.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			HeadPanel.Controls.Add((System.Windows.Forms.Control) VIPPanel);
			HeadPanel.Dock = System.Windows.Forms.DockStyle.Top;
			HeadPanel.ForeColor = System.Drawing.SystemColors.ControlText;
			HeadPanel.Location = new System.Drawing.Point(1, 1);
			HeadPanel.Margin = new System.Windows.Forms.Padding(1);
			HeadPanel.Name = "HeadPanel";
			HeadPanel.Padding = new System.Windows.Forms.Padding(1);
			HeadPanel.Size = new System.Drawing.Size(362, 66);
			HeadPanel.TabIndex = 7;
			HeadPanel.Paint += new System.Windows.Forms.PaintEventHandler(HeadPanel_Paint);
			// 
			// VIPPanel
			// 
			VIPPanel.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			VIPPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 353F));
			VIPPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			VIPPanel.Location = new System.Drawing.Point(1, 1);
			VIPPanel.Name = "VIPPanel";
			VIPPanel.Padding = new System.Windows.Forms.Padding(7, 0, 0, 0);
			VIPPanel.RowCount = 2;
			VIPPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
			VIPPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
			VIPPanel.Size = new System.Drawing.Size(360, 64);
			VIPPanel.TabIndex = 6;
			// 
			// VipSearchTxt
			// 
			VipSearchTxt.AllowExclude = false;
			VipSearchTxt.AllowNull = false;
			VipSearchTxt.AllowTabKey = false;
			VipSearchTxt.AlwaysShowSelForm = false;
			VipSearchTxt.AutoCaptionWidth = true;
			VipSearchTxt.AutoTrim = true;
			VipSearchTxt.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			VipSearchTxt.BackText = "";
			VipSearchTxt.Caption = "标题";
			VipSearchTxt.CaptionFont = new System.Drawing.Font("微软雅黑", 10.5F);
			VipSearchTxt.CaptionForeColor = System.Drawing.SystemColors.ControlText;
			VipSearchTxt.ClearTextWhenLeave = "true";
			VipSearchTxt.ColSpan = 2;
			VipSearchTxt.ControlValue = "";
			VipSearchTxt.CustomDataGridDoubleClick = false;
			VipSearchTxt.CustomSQL = null;
			VipSearchTxt.CustomWhereCondition = null;
			VipSearchTxt.Dock = System.Windows.Forms.DockStyle.Fill;
			VipSearchTxt.EnableControl = "True";
			VipSearchTxt.FillControlOnTextLeave = true;
			VipSearchTxt.FocusOnFilter = false;
			VipSearchTxt.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			VipSearchTxt.ForeColor = System.Drawing.Color.Black;
			VipSearchTxt.Format = null;
			VipSearchTxt.FormatType = null;
			VipSearchTxt.IgnoreTextChange = false;
			VipSearchTxt.ImeMode = System.Windows.Forms.ImeMode.NoControl;
			VipSearchTxt.InincludedSQL = "";
			VipSearchTxt.InitControlValueSQL = null;
			VipSearchTxt.IsChangeSize = true;
			VipSearchTxt.IsExclude = false;
			VipSearchTxt.IsGetNameByID = false;
			VipSearchTxt.IsShowType = false;
			VipSearchTxt.IsTouchPanelStyle = true;
			VipSearchTxt.LMark = "";
			VipSearchTxt.Location = new System.Drawing.Point(8, 1);
			VipSearchTxt.Margin = new System.Windows.Forms.Padding(1);
			VipSearchTxt.MaxSelectCount = 2147483647;
			VipSearchTxt.MultiSelect = 0;
			VipSearchTxt.Name = "VipSearchTxt";
			VipSearchTxt.Operator = "";
			VipSearchTxt.Padding = new System.Windows.Forms.Padding(0, 4, 0, 4);
			VipSearchTxt.PageNumber = null;
			VipSearchTxt.ParentCondition = "";
			VipSearchTxt.ParserParentCondition = "";
			VipSearchTxt.QueryValue = "{##}{##}";
			VipSearchTxt.RefElementHeight = 60;
			VipSearchTxt.RefElementWidth = 80;
			VipSearchTxt.RefID = "";
			VipSearchTxt.RefName = "";
			VipSearchTxt.RefNo = "";
			VipSearchTxt.ResultXMl = "";
			VipSearchTxt.RMark = "";
			VipSearchTxt.SelectedDataSet = null;
			VipSearchTxt.SelectedPanelHeight = 100;
			VipSearchTxt.SelectedPanelVisible = false;
			VipSearchTxt.SelectForm = null;
			VipSearchTxt.SelectFormHeight = 480;
			VipSearchTxt.SelectFormWidth = 640;
			VipSearchTxt.ShowBtnClear = true;
			VipSearchTxt.ShowFilterCondition = true;
			VipSearchTxt.ShowLine = false;
			VipSearchTxt.ShowSelectForm = false;
			VipSearchTxt.Size = new System.Drawing.Size(328, 32);
			VipSearchTxt.TabIndex = 4;
			VipSearchTxt.TempalteID = "";
			VipSearchTxt.TextMaxLen = "256";
			VipSearchTxt.ToolTips = "会员(F8)：";
			VipSearchTxt.TypeTemplateID = "";
			VipSearchTxt.UseTextValue = false;
			// 
			// VIPCustNameLab
			// 
			VIPCustNameLab.Caption = "会员名称：";
			VIPCustNameLab.CaptionFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			VIPCustNameLab.CaptionForeColor = System.Drawing.Color.Black;
			VIPCustNameLab.ControlValue = "";
			VIPCustNameLab.Dock = System.Windows.Forms.DockStyle.Fill;
			VIPCustNameLab.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			VIPCustNameLab.ForeColor = System.Drawing.Color.Black;
			VIPCustNameLab.Location = new System.Drawing.Point(9, 35);
			VIPCustNameLab.Margin = new System.Windows.Forms.Padding(2, 3, 9, 7);
			VIPCustNameLab.Name = "VIPCustNameLab";
			VIPCustNameLab.Size = new System.Drawing.Size(154, 22);
			VIPCustNameLab.TabIndex = 1;
			VIPCustNameLab.TabStop = false;
			VIPCustNameLab.TextColor = System.Drawing.Color.Black;
			VIPCustNameLab.TextFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			VIPCustNameLab.TextForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			VIPCustNameLab.ToolTips = "会员名称：";
			VIPCustNameLab.Value = "";
			VIPCustNameLab.ValueColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			VIPCustNameLab.ValueFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			// 
			// VIPPoint
			// 
			VIPPoint.Caption = "积分余额：";
			VIPPoint.CaptionFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			VIPPoint.CaptionForeColor = System.Drawing.Color.Black;
			VIPPoint.ControlValue = "";
			VIPPoint.Dock = System.Windows.Forms.DockStyle.Left;
			VIPPoint.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			VIPPoint.ForeColor = System.Drawing.Color.Black;
			VIPPoint.Location = new System.Drawing.Point(172, 35);
			VIPPoint.Margin = new System.Windows.Forms.Padding(2, 3, 9, 7);
			VIPPoint.Name = "VIPPoint";
			VIPPoint.Size = new System.Drawing.Size(156, 22);
			VIPPoint.TabIndex = 3;
			VIPPoint.TabStop = false;
			VIPPoint.TextColor = System.Drawing.Color.Black;
			VIPPoint.TextFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			VIPPoint.TextForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			VIPPoint.ToolTips = "积分余额：";
			VIPPoint.Value = "";
			VIPPoint.ValueColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			VIPPoint.ValueFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			// 
			// vipCardCodeLab
			// 
			vipCardCodeLab.Caption = "VIP卡号：";
			vipCardCodeLab.CaptionFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			vipCardCodeLab.CaptionForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			vipCardCodeLab.ControlValue = "";
			vipCardCodeLab.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			vipCardCodeLab.ForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			vipCardCodeLab.Location = new System.Drawing.Point(338, 33);
			vipCardCodeLab.Margin = new System.Windows.Forms.Padding(1);
			vipCardCodeLab.Name = "vipCardCodeLab";
			vipCardCodeLab.Padding = new System.Windows.Forms.Padding(1, 4, 0, 4);
			vipCardCodeLab.Size = new System.Drawing.Size(1, 1);
			vipCardCodeLab.TabIndex = 0;
			vipCardCodeLab.TabStop = false;
			vipCardCodeLab.TextColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			vipCardCodeLab.TextFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			vipCardCodeLab.TextForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			vipCardCodeLab.ToolTips = "VIP卡号：";
			vipCardCodeLab.Value = "";
			vipCardCodeLab.ValueColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			vipCardCodeLab.ValueFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			vipCardCodeLab.Visible = false;
			// 
			// PicPanel
			// 
			PicPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
			PicPanel.Location = new System.Drawing.Point(0, 262);
			PicPanel.Name = "PicPanel";
			PicPanel.Size = new System.Drawing.Size(200, 180);
			PicPanel.TabIndex = 0;
			// 
			// backgroundWorker1
			// 
			backgroundWorker1.WorkerReportsProgress = true;
			backgroundWorker1.DoWork += new System.ComponentModel.DoWorkEventHandler(backgroundWorker1_DoWork);
			backgroundWorker1.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(backgroundWorker1_RunWorkerCompleted);
			backgroundWorker1.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(backgroundWorker1_ProgressChanged);
			// 
			// backWorkerForOnLine
			// 
			backWorkerForOnLine.WorkerReportsProgress = true;
			// 
			// top
			// 
			top.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			top.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
			top.Controls.Add((System.Windows.Forms.Control) tableLayoutPanel2);
			top.Controls.Add((System.Windows.Forms.Control) topleft);
			top.Dock = System.Windows.Forms.DockStyle.Top;
			top.Location = new System.Drawing.Point(60, 0);
			top.Name = "top";
			top.Size = new System.Drawing.Size(752, 57);
			top.TabIndex = 1;
			// 
			// tableLayoutPanel2
			// 
			tableLayoutPanel2.ColumnCount = 2;
			tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
			tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
			tableLayoutPanel2.Controls.Add((System.Windows.Forms.Control) StroeNamePanel, 0, 0);
			tableLayoutPanel2.Controls.Add((System.Windows.Forms.Control) topRightTop, 1, 0);
			tableLayoutPanel2.Controls.Add((System.Windows.Forms.Control) topRightDown, 1, 1);
			tableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
			tableLayoutPanel2.Location = new System.Drawing.Point(123, 0);
			tableLayoutPanel2.Name = "tableLayoutPanel2";
			tableLayoutPanel2.RowCount = 2;
			tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
			tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
			tableLayoutPanel2.Size = new System.Drawing.Size(629, 57);
			tableLayoutPanel2.TabIndex = 3;
			tableLayoutPanel2.Paint += new System.Windows.Forms.PaintEventHandler(tableLayoutPanel2_Paint);
			// 
			// StroeNamePanel
			// 
			StroeNamePanel.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			StroeNamePanel.Dock = System.Windows.Forms.DockStyle.Fill;
			StroeNamePanel.ForeColor = System.Drawing.Color.Black;
			StroeNamePanel.Location = new System.Drawing.Point(0, 2);
			StroeNamePanel.Margin = new System.Windows.Forms.Padding(0, 2, 0, 2);
			StroeNamePanel.Name = "StroeNamePanel";
			tableLayoutPanel2.SetRowSpan(StroeNamePanel, 2);
			StroeNamePanel.Size = new System.Drawing.Size(314, 53);
			StroeNamePanel.TabIndex = 2;
			StroeNamePanel.Paint += new System.Windows.Forms.PaintEventHandler(StroeNamePanel_Paint);
			// 
			// topRightTop
			// 
			topRightTop.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			topRightTop.Controls.Add((System.Windows.Forms.Control) SysDate);
			topRightTop.Dock = System.Windows.Forms.DockStyle.Fill;
			topRightTop.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
			topRightTop.Location = new System.Drawing.Point(317, 3);
			topRightTop.Name = "topRightTop";
			topRightTop.Size = new System.Drawing.Size(309, 22);
			topRightTop.TabIndex = 1;
			// 
			// SysDate
			// 
			SysDate.AutoSize = true;
			SysDate.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			SysDate.ForeColor = System.Drawing.Color.Black;
			SysDate.Location = new System.Drawing.Point(258, 6);
			SysDate.Margin = new System.Windows.Forms.Padding(6, 6, 16, 3);
			SysDate.Name = "SysDate";
			SysDate.Size = new System.Drawing.Size(35, 17);
			SysDate.TabIndex = 0;
			SysDate.Text = "Date";
			SysDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// topRightDown
			// 
			topRightDown.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			topRightDown.Controls.Add((System.Windows.Forms.Control) staPrintlab);
			topRightDown.Controls.Add((System.Windows.Forms.Control) StatusLab);
			topRightDown.Dock = System.Windows.Forms.DockStyle.Fill;
			topRightDown.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
			topRightDown.Location = new System.Drawing.Point(317, 31);
			topRightDown.Name = "topRightDown";
			topRightDown.Size = new System.Drawing.Size(309, 23);
			topRightDown.TabIndex = 2;
			// 
			// staPrintlab
			// 
			staPrintlab.AutoSize = true;
			staPrintlab.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			staPrintlab.ForeColor = System.Drawing.Color.Black;
			staPrintlab.Location = new System.Drawing.Point(241, 6);
			staPrintlab.Margin = new System.Windows.Forms.Padding(6, 6, 16, 3);
			staPrintlab.Name = "staPrintlab";
			staPrintlab.Size = new System.Drawing.Size(52, 17);
			staPrintlab.TabIndex = 1;
			staPrintlab.Text = "staprint";
			// 
			// StatusLab
			// 
			StatusLab.AutoSize = true;
			StatusLab.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			StatusLab.ForeColor = System.Drawing.Color.Black;
			StatusLab.Location = new System.Drawing.Point(172, 6);
			StatusLab.Margin = new System.Windows.Forms.Padding(6, 6, 3, 3);
			StatusLab.Name = "StatusLab";
			StatusLab.Size = new System.Drawing.Size(60, 17);
			StatusLab.TabIndex = 0;
			StatusLab.Text = "statuslab";
			// 
			// topleft
			// 
			topleft.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			topleft.Controls.Add((System.Windows.Forms.Control) LogoPic);
			topleft.Dock = System.Windows.Forms.DockStyle.Left;
			topleft.Location = new System.Drawing.Point(0, 0);
			topleft.Name = "topleft";
			topleft.Padding = new System.Windows.Forms.Padding(4, 0, 0, 0);
			topleft.Size = new System.Drawing.Size(123, 57);
			topleft.TabIndex = 0;
			topleft.Paint += new System.Windows.Forms.PaintEventHandler(topleft_Paint);
			// 
			// LogoPic
			// 
			LogoPic.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			LogoPic.Location = new System.Drawing.Point(4, 0);
			LogoPic.Margin = new System.Windows.Forms.Padding(0);
			LogoPic.Name = "LogoPic";
			LogoPic.Size = new System.Drawing.Size(116, 57);
			LogoPic.TabIndex = 0;
			LogoPic.TabStop = false;
			LogoPic.Paint += new System.Windows.Forms.PaintEventHandler(LogoPic_Paint);
			// 
			// LeftPanel
			// 
			LeftPanel.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (216)))), ((int) (((byte) (229)))), ((int) (((byte) (242)))));
			LeftPanel.Controls.Add((System.Windows.Forms.Control) leftUp);
			LeftPanel.Controls.Add((System.Windows.Forms.Control) leftDown);
			LeftPanel.Dock = System.Windows.Forms.DockStyle.Left;
			LeftPanel.Location = new System.Drawing.Point(0, 0);
			LeftPanel.Margin = new System.Windows.Forms.Padding(0);
			LeftPanel.Name = "LeftPanel";
			LeftPanel.Size = new System.Drawing.Size(60, 612);
			LeftPanel.TabIndex = 1;
			// 
			// leftUp
			// 
			leftUp.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			leftUp.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (216)))), ((int) (((byte) (229)))), ((int) (((byte) (242)))));
			leftUp.Dock = System.Windows.Forms.DockStyle.Fill;
			leftUp.FlowDirection = System.Windows.Forms.FlowDirection.TopDown;
			leftUp.Location = new System.Drawing.Point(0, 0);
			leftUp.Margin = new System.Windows.Forms.Padding(0);
			leftUp.Name = "leftUp";
			leftUp.Size = new System.Drawing.Size(60, 158);
			leftUp.TabIndex = 4;
			// 
			// leftDown
			// 
			leftDown.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (216)))), ((int) (((byte) (229)))), ((int) (((byte) (242)))));
			leftDown.Dock = System.Windows.Forms.DockStyle.Bottom;
			leftDown.FlowDirection = System.Windows.Forms.FlowDirection.BottomUp;
			leftDown.Location = new System.Drawing.Point(0, 158);
			leftDown.Name = "leftDown";
			leftDown.Size = new System.Drawing.Size(60, 454);
			leftDown.TabIndex = 5;
			// 
			// backgroundWorker2
			// 
			backgroundWorker2.WorkerReportsProgress = true;
			backgroundWorker2.DoWork += new System.ComponentModel.DoWorkEventHandler(backgroundWorker2_DoWork);
			backgroundWorker2.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(backgroundWorker2_ProgressChanged);
			// 
			// search_down
			// 
			search_down.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			search_down.Controls.Add((System.Windows.Forms.Control) panel3);
			search_down.Dock = System.Windows.Forms.DockStyle.Bottom;
			search_down.Location = new System.Drawing.Point(60, 501);
			search_down.Name = "search_down";
			search_down.Size = new System.Drawing.Size(364, 50);
			search_down.TabIndex = 2;
			// 
			// panel3
			// 
			panel3.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			panel3.Controls.Add((System.Windows.Forms.Control) refItem);
			panel3.Dock = System.Windows.Forms.DockStyle.Fill;
			panel3.Location = new System.Drawing.Point(0, 0);
			panel3.Name = "panel3";
			panel3.Padding = new System.Windows.Forms.Padding(7, 15, 5, 15);
			panel3.Size = new System.Drawing.Size(364, 50);
			panel3.TabIndex = 1;
			// 
			// refItem
			// 
			refItem.AllowExclude = false;
			refItem.AllowNull = false;
			refItem.AllowTabKey = false;
			refItem.AlwaysShowSelForm = false;
			refItem.AutoCaptionWidth = true;
			refItem.AutoTrim = true;
			refItem.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			refItem.BackText = "";
			refItem.Caption = "商    品：";
			refItem.CaptionFont = new System.Drawing.Font("微软雅黑", 10.5F);
			refItem.CaptionForeColor = System.Drawing.SystemColors.ControlText;
			refItem.ClearTextWhenLeave = "true";
			refItem.ColSpan = 1;
			refItem.ControlValue = "";
			refItem.CustomDataGridDoubleClick = false;
			refItem.CustomSQL = null;
			refItem.CustomWhereCondition = null;
			refItem.Dock = System.Windows.Forms.DockStyle.Fill;
			refItem.EnableControl = "True";
			refItem.FillControlOnTextLeave = true;
			refItem.FocusOnFilter = false;
			refItem.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
			refItem.ForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (94)))), ((int) (((byte) (94)))), ((int) (((byte) (94)))));
			refItem.Format = null;
			refItem.FormatType = null;
			refItem.IgnoreTextChange = false;
			refItem.ImeMode = System.Windows.Forms.ImeMode.NoControl;
			refItem.InincludedSQL = "";
			refItem.InitControlValueSQL = null;
			refItem.IsChangeSize = false;
			refItem.IsExclude = false;
			refItem.IsGetNameByID = false;
			refItem.IsShowType = false;
			refItem.IsTouchPanelStyle = true;
			refItem.LMark = "";
			refItem.Location = new System.Drawing.Point(7, 15);
			refItem.Margin = new System.Windows.Forms.Padding(4, 3, 0, 8);
			refItem.MaxSelectCount = 2147483647;
			refItem.MultiSelect = 0;
			refItem.Name = "refItem";
			refItem.Operator = "";
			refItem.PageNumber = null;
			refItem.ParentCondition = "";
			refItem.ParserParentCondition = "";
			refItem.QueryValue = "{##}{##}";
			refItem.RefElementHeight = 60;
			refItem.RefElementWidth = 80;
			refItem.RefID = "";
			refItem.RefName = "";
			refItem.RefNo = "";
			refItem.ResultXMl = "";
			refItem.RMark = "";
			refItem.SelectedDataSet = null;
			refItem.SelectedPanelHeight = 100;
			refItem.SelectedPanelVisible = false;
			refItem.SelectForm = null;
			refItem.SelectFormHeight = 480;
			refItem.SelectFormWidth = 640;
			refItem.ShowBtnClear = false;
			refItem.ShowFilterCondition = true;
			refItem.ShowSelectForm = true;
			refItem.Size = new System.Drawing.Size(352, 32);
			refItem.TabIndex = 3;
			refItem.TempalteID = "";
			refItem.TextMaxLen = "256";
			refItem.ToolTips = "商品";
			refItem.TypeTemplateID = "";
			refItem.UseTextValue = false;
			refItem.FillControl += new UFIDA.Retail.Components.CustomEventHandler(refItem_FillControl);
			refItem.KeyDown += new System.Windows.Forms.KeyEventHandler(refItem_KeyDown);
			refItem.SelectFormOpenning += new UFIDA.Retail.Components.CustomEventHandler(refItem_SelectFormOpenning);
			// 
			// VipSearchTxtBox
			// 
			VipSearchTxtBox.AllowChars = "";
			VipSearchTxtBox.AllowSpace = false;
			VipSearchTxtBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
			VipSearchTxtBox.AutoCaptionWidth = false;
			VipSearchTxtBox.AutoTitleWidth = "False";
			VipSearchTxtBox.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (0)))), ((int) (((byte) (157)))), ((int) (((byte) (226)))));
			VipSearchTxtBox.BackText = null;
			VipSearchTxtBox.BorderColor = System.Drawing.Color.FromArgb(((int) (((byte) (0)))), ((int) (((byte) (157)))), ((int) (((byte) (226)))));
			VipSearchTxtBox.Caption = "会员(F8):";
			VipSearchTxtBox.CaptionBackColor = System.Drawing.SystemColors.Control;
			VipSearchTxtBox.CaptionFont = new System.Drawing.Font("微软雅黑", 10.5F);
			VipSearchTxtBox.CaptionForeColor = System.Drawing.SystemColors.ControlText;
			VipSearchTxtBox.ColSpan = 1;
			VipSearchTxtBox.DenyChars = "";
			VipSearchTxtBox.EnableControl = "True";
			VipSearchTxtBox.Font = new System.Drawing.Font("微软雅黑", 10.5F);
			VipSearchTxtBox.ForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			VipSearchTxtBox.GotFocusBorderColor = System.Drawing.Color.FromArgb(((int) (((byte) (0)))), ((int) (((byte) (157)))), ((int) (((byte) (226)))));
			VipSearchTxtBox.InincludedSQL = "";
			VipSearchTxtBox.Location = new System.Drawing.Point(3, 35);
			VipSearchTxtBox.Name = "VipSearchTxtBox";
			VipSearchTxtBox.QueryValue = "";
			VipSearchTxtBox.Size = new System.Drawing.Size(344, 27);
			VipSearchTxtBox.TabIndex = 4;
			VipSearchTxtBox.TextDataType = "text";
			VipSearchTxtBox.TextFont = new System.Drawing.Font("微软雅黑", 10.5F);
			VipSearchTxtBox.TextImeMode = "NoControl";
			VipSearchTxtBox.TextMaxLen = "256";
			VipSearchTxtBox.ToolTips = "会员(F8):";
			VipSearchTxtBox.Validation = false;
			VipSearchTxtBox.Visible = false;
			// 
			// VipSearchBtn
			// 
			VipSearchBtn.AutoSizeWithBackgroudImage = false;
			VipSearchBtn.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (0)))), ((int) (((byte) (157)))), ((int) (((byte) (226)))));
			VipSearchBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
			VipSearchBtn.BorderColor = System.Drawing.Color.FromArgb(((int) (((byte) (0)))), ((int) (((byte) (157)))), ((int) (((byte) (226)))));
			VipSearchBtn.BorderSize = 1;
			VipSearchBtn.DialogResult = System.Windows.Forms.DialogResult.None;
			VipSearchBtn.DisableBackColor = System.Drawing.SystemColors.Control;
			VipSearchBtn.DisableBorderColor = System.Drawing.SystemColors.Control;
			VipSearchBtn.DisabledBackgroundImage = null;
			VipSearchBtn.DisabledForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (173)))), ((int) (((byte) (173)))), ((int) (((byte) (173)))));
			VipSearchBtn.DisableForeColor = System.Drawing.SystemColors.ControlText;
			VipSearchBtn.ForeColor = System.Drawing.Color.White;
			VipSearchBtn.GroupName = "";
			VipSearchBtn.HightLightBackColor = System.Drawing.SystemColors.Control;
			VipSearchBtn.HightLightBackgroundImage = null;
			VipSearchBtn.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
			VipSearchBtn.HightLightFont = new System.Drawing.Font("微软雅黑", 9F);
			VipSearchBtn.HightLightForeColor = System.Drawing.Color.White;
			VipSearchBtn.Image = null;
			VipSearchBtn.IsHightLight = false;
			VipSearchBtn.IsLinearGradientBack = false;
			VipSearchBtn.IsRoundCorner = false;
			VipSearchBtn.LinearGradientFrontColor = System.Drawing.Color.White;
			VipSearchBtn.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			VipSearchBtn.LinearGradientScale = 1F;
			VipSearchBtn.Location = new System.Drawing.Point(99, 35);
			VipSearchBtn.MouseDownBackColor = System.Drawing.Color.FromArgb(((int) (((byte) (0)))), ((int) (((byte) (157)))), ((int) (((byte) (226)))));
			VipSearchBtn.MouseDownBackgroundImage = null;
			VipSearchBtn.MouseDownBorderColor = System.Drawing.SystemColors.Control;
			VipSearchBtn.MouseDownFont = new System.Drawing.Font("微软雅黑", 9F);
			VipSearchBtn.MouseDownForeColor = System.Drawing.Color.White;
			VipSearchBtn.MouseEnterBackgroundImage = null;
			VipSearchBtn.Name = "VipSearchBtn";
			VipSearchBtn.Size = new System.Drawing.Size(54, 27);
			VipSearchBtn.TabIndex = 5;
			VipSearchBtn.Text = "确定";
			VipSearchBtn.TextImagePadding = 0;
			VipSearchBtn.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
			VipSearchBtn.TextWrap = true;
			VipSearchBtn.Title = "";
			VipSearchBtn.TitleFont = new System.Drawing.Font("微软雅黑", 9F);
			VipSearchBtn.ToolTips = "确定";
			VipSearchBtn.VKCode = ((short) (0));
			// 
			// VIPLevel
			// 
			VIPLevel.BackColor = System.Drawing.Color.FromArgb(((int) (((byte) (238)))), ((int) (((byte) (243)))), ((int) (((byte) (250)))));
			VIPLevel.Caption = "会员级别：";
			VIPLevel.CaptionFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			VIPLevel.CaptionForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			VIPLevel.ControlValue = "";
			VIPLevel.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			VIPLevel.ForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			VIPLevel.Location = new System.Drawing.Point(351, 33);
			VIPLevel.Margin = new System.Windows.Forms.Padding(1);
			VIPLevel.Name = "VIPLevel";
			VIPLevel.Padding = new System.Windows.Forms.Padding(9, 4, 0, 4);
			VIPLevel.Size = new System.Drawing.Size(1, 1);
			VIPLevel.TabIndex = 2;
			VIPLevel.TabStop = false;
			VIPLevel.TextColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			VIPLevel.TextFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			VIPLevel.TextForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			VIPLevel.ToolTips = "会员级别：";
			VIPLevel.Value = "";
			VIPLevel.ValueColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
			VIPLevel.ValueFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte) (134)));
			VIPLevel.Visible = false;
			// 
			// timer2
			// 
			timer2.Interval = 500;
			timer2.Tick += new System.EventHandler(timer2_Tick);
			// 
			// FormRetail
			// 
			AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			BackColor = System.Drawing.SystemColors.ControlLightLight;
			ClientSize = new System.Drawing.Size(812, 612);
			ControlBox = false;
			Controls.Add((System.Windows.Forms.Control) MainFrame);
			Controls.Add((System.Windows.Forms.Control) search_down);
			Controls.Add((System.Windows.Forms.Control) bill_bottom);
			Controls.Add((System.Windows.Forms.Control) GroupItemPick);
			Controls.Add((System.Windows.Forms.Control) top);
			Controls.Add((System.Windows.Forms.Control) LeftPanel);
			DoubleBuffered = true;
			FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
			Icon = (System.Drawing.Icon) @as.GetObject("$this.Icon");
			KeyPreview = true;
			Name = "FormRetail";
			StartPosition = System.Windows.Forms.FormStartPosition.Manual;
			Text = "Form1";
			Deactivate += new System.EventHandler(FormRetail_Deactivate);
			Load += new System.EventHandler(FormRetail_Load);
			Shown += new System.EventHandler(FormRetail_Shown);
			Activated += new System.EventHandler(FormRetail_Activated);
			FormClosing += new System.Windows.Forms.FormClosingEventHandler(FormRetail_FormClosing);
			GroupItemPick.ResumeLayout(false);
			tabControlRight.ResumeLayout(false);
			tabItem.ResumeLayout(false);
			ItemSelect.ResumeLayout(false);
			tabPromotion.ResumeLayout(false);
			RetailInfo.ResumeLayout(false);
			bill_bottom.ResumeLayout(false);
			MainFrame.ResumeLayout(false);
			panel4.ResumeLayout(false);
			GridViewPanel.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize) myGridView).EndInit();
			GridDirectionPanel.ResumeLayout(false);
			ItemInfoPanel.ResumeLayout(false);
			tableLayoutPanel1.ResumeLayout(false);
			tableLayoutPanel1.PerformLayout();
			flowLayoutPanel2.ResumeLayout(false);
			flowLayoutPanel1.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize) picItem).EndInit();
			PanelVipInfo.ResumeLayout(false);
			RowEditPanel.ResumeLayout(false);
			HeadPanel.ResumeLayout(false);
			top.ResumeLayout(false);
			tableLayoutPanel2.ResumeLayout(false);
			topRightTop.ResumeLayout(false);
			topRightTop.PerformLayout();
			topRightDown.ResumeLayout(false);
			topRightDown.PerformLayout();
			topleft.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize) LogoPic).EndInit();
			LeftPanel.ResumeLayout(false);
			search_down.ResumeLayout(false);
			panel3.ResumeLayout(false);
			ResumeLayout(false);
		}
	}
}
