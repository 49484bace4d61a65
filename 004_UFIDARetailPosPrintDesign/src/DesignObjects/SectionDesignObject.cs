/*
 * Shows one section of a print layout in a WinForms designer: a title bar with an expand icon and
 * a label, above a content panel that holds row controls. The control wraps the
 * SectionLayoutElement given through LayoutElement. Changes on that element (a child inserted, the
 * element removed) drive DataBind, which rebuilds the rows through DesignObjectHelper, hooks each
 * row's resize, select and child-added events, and recomputes the height. Context menu items,
 * drag-and-drop on the title and content panels, and mouse handlers on the title label turn user
 * actions into calls on the layout element or DesignObjectHelper. Selection is kept in isSelected
 * and painted as a border in OnPaint. LayoutElement must be set before Expanded, SetHeight,
 * DataBind or any drag handling runs, because they all dereference sectionLayoutElement.
 */
namespace UFIDA.Retail.PosPrint.Design.DesignObjects
{
	using System;
	using System.Collections.Generic;
	using System.ComponentModel;
	using System.Drawing;
	using System.Drawing.Drawing2D;
	using System.IO;
	using System.Windows.Forms;
	using UFIDA.Retail.PosPrint.Common;
	using UFIDA.Retail.PosPrint.Common.Layout;
	using UFIDA.Retail.PosPrint.Interfaces;


	/// <summary>
	/// 段设计器显示对象类
	/// </summary>
	public class SectionDesignObject : UserControl, IDesignObject
    {
		#region Events 段的位置发生改变
		/// <summary>
		/// Raised by FirePostionChanged with this control as sender.
		/// </summary>
		public event EventHandler PostionChanged;
		/// <summary>
		/// Raised with this section as sender when the section itself is clicked, or with a row as
		/// sender when a row reports selection, so handlers must check the sender.
		/// </summary>
		public event EventHandler Selected;
		#endregion

		#region  Constructor 构造函数
        /// <summary>
        /// 构造函数
        /// </summary>
        public SectionDesignObject()
        {
            // ApplyUIText must run after InitializeComponent because it writes to the menu items
            // and label created there, replacing their designer texts with resource strings.
            InitializeComponent();
            ApplyUIText();

            // 背景色
            this.labelTitle.BackColor = ApplicationConstants.SectionBackColor;
            this.panelContent.BackColor = ApplicationConstants.SectionBackColor;
            this.pictureBoxTagExpand.BackColor = ApplicationConstants.SectionBackColor;
            // These public fields refer to the same panel instances as the private panelTitle and
            // internal panelContent fields.
            this.PanelTitle = panelTitle;
            this.PanelContent = panelContent;
        }
		#endregion

        /// <summary>
        /// 设置内部属性，显示于属性窗体中。
        /// </summary>
        public IDesignObject SelectedObject { get; set; }

        /// <summary>
        /// Overwritten each time the mouse enters the title label and restored when it leaves.
        /// </summary>
        private Cursor backupCursor = Cursor.Current;

		#region Private Members 销毁(Dispose)
        /// <summary>
        /// 清除所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            // The designer container holds the context menu, so disposing it also releases the
            // menu.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
		#endregion

		#region UI Memebers 

        /// <summary>
		/// 必需的设计器变量。
		/// </summary>
		private System.ComponentModel.IContainer components;

		/// <summary>
		/// 面板菜单-设计器
		/// </summary>
		private System.Windows.Forms.ContextMenuStrip contextMenuStripSection;
		private System.Windows.Forms.ToolStripMenuItem addRowToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
		private System.Windows.Forms.ToolStripMenuItem moveUpToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem moveDownToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
		private System.Windows.Forms.ToolStripMenuItem deleteToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator3;
		private System.Windows.Forms.ToolStripMenuItem showPropertyToolStripMenuItem;
		private System.Windows.Forms.Panel panelTitle;
		/// <summary>
		/// Parent of the row controls; DataBind hands it to DesignObjectHelper.DataBind to fill,
		/// and SetHeight sums its children.
		/// </summary>
		internal System.Windows.Forms.Panel panelContent;
		private ToolStripMenuItem moveTopToolStripMenuItem;
		private ToolStripMenuItem moveBottomToolStripMenuItem;
		private Label labelTitle;
		private PictureBox pictureBoxTagExpand;

		/// <summary>
		/// UI 初始化
		/// </summary>
		private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SectionDesignObject));
            this.contextMenuStripSection = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.addRowToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.moveTopToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.moveUpToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.moveDownToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.moveBottomToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.deleteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
            this.showPropertyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.panelTitle = new System.Windows.Forms.Panel();
            this.labelTitle = new System.Windows.Forms.Label();
            this.pictureBoxTagExpand = new System.Windows.Forms.PictureBox();
            this.panelContent = new System.Windows.Forms.Panel();
            this.contextMenuStripSection.SuspendLayout();
            this.panelTitle.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxTagExpand)).BeginInit();
            this.SuspendLayout();
            // 
            // contextMenuStripSection
            // 
            this.contextMenuStripSection.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.addRowToolStripMenuItem,
            this.toolStripSeparator1,
            this.moveTopToolStripMenuItem,
            this.moveUpToolStripMenuItem,
            this.moveDownToolStripMenuItem,
            this.moveBottomToolStripMenuItem,
            this.toolStripSeparator2,
            this.deleteToolStripMenuItem,
            this.toolStripSeparator3,
            this.showPropertyToolStripMenuItem});
            this.contextMenuStripSection.Name = "contextMenuStripSection";
            this.contextMenuStripSection.Size = new System.Drawing.Size(153, 198);
            // 
            // addRowToolStripMenuItem
            // 
			this.addRowToolStripMenuItem.Name = "addRowToolStripMenuItem";
            this.addRowToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.addRowToolStripMenuItem.Text = "添加行(&A)";
            this.addRowToolStripMenuItem.Click += new System.EventHandler(this.addRowToolStripMenuItem_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(149, 6);
            // 
            // moveTopToolStripMenuItem
            // 
            this.moveTopToolStripMenuItem.Name = "moveTopToolStripMenuItem";
            this.moveTopToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.moveTopToolStripMenuItem.Text = "最上(&S)";
            this.moveTopToolStripMenuItem.Click += new System.EventHandler(this.moveTopToolStripMenuItem_Click);
            // 
            // moveUpToolStripMenuItem
            // 
            this.moveUpToolStripMenuItem.Name = "moveUpToolStripMenuItem";
            this.moveUpToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.moveUpToolStripMenuItem.Text = "上移(&F)";
            this.moveUpToolStripMenuItem.Click += new System.EventHandler(this.moveUpToolStripMenuItem_Click);
            // 
            // moveDownToolStripMenuItem
            // 
            this.moveDownToolStripMenuItem.Name = "moveDownToolStripMenuItem";
            this.moveDownToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.moveDownToolStripMenuItem.Text = "下移(&N)";
            this.moveDownToolStripMenuItem.Click += new System.EventHandler(this.moveDownToolStripMenuItem_Click);
            // 
            // moveBottomToolStripMenuItem
            // 
            this.moveBottomToolStripMenuItem.Name = "moveBottomToolStripMenuItem";
            this.moveBottomToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.moveBottomToolStripMenuItem.Text = "最下(&E)";
            this.moveBottomToolStripMenuItem.Click += new System.EventHandler(this.moveBottomToolStripMenuItem_Click);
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
            // toolStripSeparator3
            // 
            this.toolStripSeparator3.Name = "toolStripSeparator3";
            this.toolStripSeparator3.Size = new System.Drawing.Size(149, 6);
            // 
            // showPropertyToolStripMenuItem
            // 
            this.showPropertyToolStripMenuItem.Name = "showPropertyToolStripMenuItem";
            this.showPropertyToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.showPropertyToolStripMenuItem.Text = "属性(&P)";
            this.showPropertyToolStripMenuItem.Click += new System.EventHandler(this.showPropertyToolStripMenuItem_Click);
            // 
            // panelTitle
            // 
            this.panelTitle.AllowDrop = true;
            this.panelTitle.BackColor = System.Drawing.Color.Transparent;
            this.panelTitle.ContextMenuStrip = this.contextMenuStripSection;
            this.panelTitle.Controls.Add(this.labelTitle);
            this.panelTitle.Controls.Add(this.pictureBoxTagExpand);
            this.panelTitle.Dock = System.Windows.Forms.DockStyle.Top;
            this.panelTitle.Location = new System.Drawing.Point(1, 5);
            this.panelTitle.Name = "panelTitle";
            this.panelTitle.Size = new System.Drawing.Size(383, 16);
            this.panelTitle.TabIndex = 1;
            this.panelTitle.DragDrop += new System.Windows.Forms.DragEventHandler(this.panelTitle_DragDrop);
            this.panelTitle.DragOver += new System.Windows.Forms.DragEventHandler(this.panelTitle_DragOver);
            this.panelTitle.DoubleClick += new System.EventHandler(this.panelTitle_DoubleClick);
            this.panelTitle.Click += new System.EventHandler(this.panelTitle_Click);
            // 
            // labelTitle
            // 
            this.labelTitle.AutoSize = true;
            this.labelTitle.Dock = System.Windows.Forms.DockStyle.Left;
            this.labelTitle.Font = new Font("宋体", 12F, System.Drawing.FontStyle.Regular, GraphicsUnit.Point, ((byte)(134)));
            this.labelTitle.Location = new System.Drawing.Point(16, 0);
            this.labelTitle.Name = "labelTitle";
            this.labelTitle.Size = new System.Drawing.Size(112, 16);
            this.labelTitle.TabIndex = 0;
            this.labelTitle.Text = "Section Title";
            this.labelTitle.MouseMove += new MouseEventHandler(DesignObject_MouseMove);
            this.labelTitle.MouseDown += new MouseEventHandler(DesignObject_MouseDown);
            this.labelTitle.MouseUp += new MouseEventHandler(DesignObject_MouseUp);
            this.labelTitle.DoubleClick += new System.EventHandler(this.labelTitle_DoubleClick);
            this.labelTitle.MouseLeave += new EventHandler(labelTitle_MouseLeave);
            this.labelTitle.DragOver += new DragEventHandler(labelTitle_DragOver);
            this.labelTitle.DragDrop += new DragEventHandler(labelTitle_DragDrop);
            this.labelTitle.MouseEnter += new EventHandler(labelTitle_MouseEnter);
            // 
            // pictureBoxTagExpand
            // 
            this.pictureBoxTagExpand.Dock = DockStyle.Left;
            this.pictureBoxTagExpand.Image = ((Image)(resources.GetObject("pictureBoxTagExpand.Image")));
            this.pictureBoxTagExpand.Location = new Point(0, 0);
            this.pictureBoxTagExpand.Name = "pictureBoxTagExpand";
            this.pictureBoxTagExpand.Size = new Size(16, 16);
            this.pictureBoxTagExpand.TabIndex = 2;
            this.pictureBoxTagExpand.TabStop = false;
            this.pictureBoxTagExpand.Click += new EventHandler(pictureBoxTitleLeft_Click);
            this.pictureBoxTagExpand.MouseDown += new MouseEventHandler(pictureBoxTagExpand_MouseDown);
			
            // 
            // panelContent
            // 
            this.panelContent.AllowDrop = true;
            this.panelContent.ContextMenuStrip = this.contextMenuStripSection;
            this.panelContent.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelContent.Location = new System.Drawing.Point(1, 21);
            this.panelContent.Name = "panelContent";
            this.panelContent.Padding = new System.Windows.Forms.Padding(5);
            this.panelContent.Size = new System.Drawing.Size(383, 112);
            this.panelContent.TabIndex = 2;
            this.panelContent.DragDrop += new System.Windows.Forms.DragEventHandler(this.panelContent_DragDrop);
            this.panelContent.DragOver += new System.Windows.Forms.DragEventHandler(this.panelContent_DragOver);
            this.panelContent.ControlRemoved += new ControlEventHandler(panelContent_ControlRemoved);
            this.panelContent.Click += new EventHandler(panelContent_Click);
            // 
            // SectionDesignObject
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Transparent;
            this.Controls.Add(this.panelContent);
            this.Controls.Add(this.panelTitle);
            this.ContextMenuStrip = this.contextMenuStripSection;
            this.Name = "SectionDesignObject";
            this.Padding = new Padding(1, 5, 1, 1);
            this.Size = new System.Drawing.Size(385, 134);
            this.contextMenuStripSection.ResumeLayout(false);
            this.panelTitle.ResumeLayout(false);
            this.panelTitle.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxTagExpand)).EndInit();
            this.ResumeLayout(false);

        }

        /// <summary>
        /// 文本初始化
        /// </summary>
        private void ApplyUIText()
        {
            //面板菜单-设计器
            this.addRowToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SectionDesignObject_addRowToolStripMenuItem_Text;
            this.moveTopToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SectionDesignObject_moveTopToolStripMenuItem_Text;
            this.moveUpToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SectionDesignObject_moveUpToolStripMenuItem_Text;
            this.moveDownToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SectionDesignObject_moveDownToolStripMenuItem_Text;
            this.moveBottomToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SectionDesignObject_moveBottomToolStripMenuItem_Text;
            this.deleteToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SectionDesignObject_deleteToolStripMenuItem_Text;
            this.showPropertyToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SectionDesignObject_showPropertyToolStripMenuItem_Text;
            // This resource title is shown until DataBind replaces it with
            // sectionLayoutElement.Title.
            this.labelTitle.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SectionDesignObject_labelTitle_Text;
        }
		#endregion

		#region Properties

		/// <summary>
		/// 获取或设置ILayoutElement
		/// </summary>
		public ILayoutElement LayoutElement
		{
			get
			{
			    return sectionLayoutElement;
			}
			set
			{
				// The value must be a SectionLayoutElement; any other type makes the as-cast yield
				// null, and the next line then throws NullReferenceException.
				this.sectionLayoutElement = value as SectionLayoutElement;
				// Removing before adding keeps exactly one subscription when the same element is
				// assigned again, so one insert does not trigger several rebinds.
				this.sectionLayoutElement.ChildInserted -= sectionLayoutElement_ChildInserted;
				this.sectionLayoutElement.ChildInserted += sectionLayoutElement_ChildInserted;
				this.sectionLayoutElement.Removed -= sectionLayoutElement_Removed;
				this.sectionLayoutElement.Removed += sectionLayoutElement_Removed;
			}
		}

		/// <summary>
		/// 获取或设置段是否展开
		/// </summary>
		public bool Expanded
		{
			// The flag lives on the layout element rather than the control, so it is kept with the
			// layout; SetHeight branches on this same value.
			get { return sectionLayoutElement.Expanded; }
			set { sectionLayoutElement.Expanded = value; }
		}

		/// <summary>
		/// 获取或设置布局元素
		/// </summary>
		private SectionLayoutElement sectionLayoutElement;
		#endregion

        #region IDesignObject 成员
        /// <summary>
        /// 段的位置发送改变的事件
        /// </summary>
		public void FirePostionChanged()
		{
			// The delegate is null when nobody has subscribed, hence the check.
			if (PostionChanged != null)
				PostionChanged(this, new EventArgs());
		}
        /// <summary>
        /// 父设计对象
        /// </summary>
		public IDesignObject ParentObject
		{ 
			get
			{
				return parentObject;
			}
			set
			{
				parentObject = value;
			}
		}
        /// <summary>
        /// 注册事件
        /// </summary>
		public void RegisterEvents()
		{
			// RegisterEvents and UnregisterEvents must be paired. Removal works with a new
			// delegate instance because delegates with the same target and method compare equal.
			// The LayoutElement setter also hooks sectionLayoutElement_Removed, so after
			// registering, both handlers run on Removed.
			this.LayoutElement.Removed += new EventHandler(LayoutElement_Removed);
		}
        /// <summary>
        /// 注销事件
        /// </summary>
		public void UnregisterEvents()
		{
			this.LayoutElement.Removed -= new EventHandler(LayoutElement_Removed);
		}
        /// <summary>
        /// 移除对象
        /// </summary>
		public void LayoutElement_Removed(object sender, EventArgs e)
		{
			// Parent is null once the control is detached, and then nothing is done.
			if(this.Parent != null)
				this.Parent.Controls.Remove(this);
		}

		/// <summary>
        /// 设置高度
        /// </summary>
		private void SetHeight()
		{
			// Expanded example with designer values: rows of 20 and 30 give 50, plus content
			// padding 5+5, title 16 and control padding 5+1, making 82. Collapsed: 16+5+1 = 22.
			if (this.sectionLayoutElement.Expanded)
			{
				int i = 0;
				// Each child is cast to UserControl, so a child of any other type throws
				// InvalidCastException.
				foreach (UserControl rowDesignObject in panelContent.Controls)
				{
					i += rowDesignObject.Height;
				}

                this.Height = i + 
					this.panelContent.Padding.Top + this.panelContent.Padding.Bottom + 
					this.panelTitle.Height + 
					this.Padding.Top + this.Padding.Bottom;
			}
			else
			{
				this.Height = this.panelTitle.Height + 
					this.Padding.Top + this.Padding.Bottom;
			}

		}

		/// <summary>
        /// 段设计器转布局元素
        /// </summary>
		public ILayoutElement ToLayoutElement()
		{
		    // Returns the wrapped element instance itself, so changes made through the result
		    // affect this section.
		    return this.sectionLayoutElement;
		}

        #endregion

        #region Event Handlers 事件处理

        /// <summary>
        /// 面板标题双击
        /// </summary>
		private void panelTitle_DoubleClick(object sender, EventArgs e)
		{
			TagContentPanel();
		}
        
        /// <summary>
        /// 显示段的内容
        /// </summary>
        private void ShowContentPanel()
		{
			// Expanded is set before SetHeight because SetHeight branches on it.
			Expanded = true;
			this.SetHeight();
		}
        
        /// <summary>
        /// 隐藏段的内容
        /// </summary>
        private void HideContentPanel()
		{
			Expanded = false;
			this.SetHeight();
		}

        /// <summary>
        /// 标题面板双击
        /// </summary>
        private void labelTitle_DoubleClick(object sender, EventArgs e)
		{
			TagContentPanel();
		}
		#endregion

        #region Private Method

        #region Public Members - 公共成员
        /// <summary>
        /// 标签页伸展
        /// </summary>
        private void TagContentPanel()
		{
			//折叠时
			if (panelContent.Height > 0)
			{
                // The state is read from panelContent.Height rather than Expanded: SetHeight
                // shrinks the control to title plus padding, which leaves the Fill-docked content
                // panel 0 high, so the next toggle expands. The icon file is loaded from
                // ImageDirectory on every toggle, and Image.FromFile throws FileNotFoundException
                // if it is missing.
                this.pictureBoxTagExpand.Image = Image.FromFile(Path.Combine(PosPrintConfig.Instance.ImageDirectory, "OpenSection.ico"));
				HideContentPanel();
			}
			else//伸展时
			{
                this.pictureBoxTagExpand.Image = Image.FromFile(Path.Combine(PosPrintConfig.Instance.ImageDirectory, "CloseSection.ico"));
				ShowContentPanel();
			}
		}

        #region 右键菜单

        private void deleteToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// The control is removed from the design panel only when the helper reports that the
			// removal took place.
			bool bRemoved = DesignObjectHelper.Remove(this);
			
            // 如果删除
			if (bRemoved)
			{
				Remove();
			}
		}

		// 删除段设计器
		private void Remove()
		{
			(ParentObject as Design.Components.DesignPanel).Remove(this);
			// Also reached from sectionLayoutElement_Removed. The cast above requires ParentObject
			// to be a DesignPanel; otherwise it yields null and the call throws.
			this.Refresh();
		}

		#region 向上方向
		private void moveTopToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// The four move items delegate reordering to DesignObjectHelper, passing this section.
			DesignObjectHelper.MoveFirst(this);
		}

		private void moveUpToolStripMenuItem_Click(object sender, EventArgs e)
		{
			DesignObjectHelper.MovePrevious(this);
		}
		#endregion
		#region 向下方向
		private void moveDownToolStripMenuItem_Click(object sender, EventArgs e)
		{
			DesignObjectHelper.MoveNext(this);
		}

		private void moveBottomToolStripMenuItem_Click(object sender, EventArgs e)
		{
			DesignObjectHelper.MoveLast(this);
		}
		#endregion
		#endregion
		#endregion

		#region Private Members - 私有成员

		#region DataBind 数据绑定
		/// <summary>
		/// 布局元素添加孩子时的事件响应方法
		/// </summary>
		private void sectionLayoutElement_ChildInserted(object sender, ChildInsertedEventArgs e)
		{
			// The rows are rebuilt first so that the new child's control exists before Select
			// searches panelContent for it.
			this.DataBind();
            Select(e.Child);
		}

		private void sectionLayoutElement_Removed(object sender, EventArgs e)
		{
			// When the wrapped element is removed from the layout, this control is also taken off
			// the design panel.
			this.Remove();
		}

        /// <summary>
        /// 数据绑定
        /// </summary>
		public void DataBind()
		{
			// SuspendLayout pairs with the ResumeLayout at the end, so the rebuilt rows and the
			// new height are laid out once.
			this.SuspendLayout();
			// Stays true only while the helper fills the panel.
			isDataBinding = true;

			DesignObjectHelper.DataBind(this.panelContent, this);
			isDataBinding = false;

			// Each child is cast to RowDesignObject. The -= before each += keeps one subscription
			// per row across repeated DataBind calls.
			foreach (RowDesignObject rowDesignObject in panelContent.Controls)
			{
				rowDesignObject.Resize -= designObject_Resize;
				rowDesignObject.Resize += designObject_Resize;
				rowDesignObject.Selected -= rowDesignObject_Selected;
				rowDesignObject.Selected += rowDesignObject_Selected;
				rowDesignObject.ChildAdded -= rowDesignObject_ChildAdded;
				rowDesignObject.ChildAdded += rowDesignObject_ChildAdded;
			}

			// The title is refreshed from the element on every bind, so a renamed section shows
			// its new title after rebinding.
			this.labelTitle.Text = this.sectionLayoutElement.Title;
            SetHeight();
		    Refresh();
			this.ResumeLayout();
		}

		/// <summary>
		/// 添加孩子节点
		/// </summary>
		private void rowDesignObject_ChildAdded(object sender, ChildAddedEventArgs e)
		{
			// The whole section is rebound before selecting. Select only selects a row whose
			// LayoutElement equals the given element; if none matches, nothing is selected.
			DataBind();

            Select(e.ChildElement);
		}


		private void rowDesignObject_Selected(object sender, EventArgs e)
		{
			// The row is passed on as the sender, so listeners see which row was chosen.
			FireSelected(sender);
		}
		#endregion

        #region DrawBorder 绘制边框和背景颜色

        /// <summary>
		/// 绘制自身背景色
		/// </summary>
		protected override void OnPaint(PaintEventArgs e)
		{
			// The title fill is drawn last so that it covers the border where they overlap.
			base.OnPaint(e);

			// 绘制边框，如果选中的话
			if (IsSelected)
			{
				DrawBorder(e.Graphics);
			}

			// 背景颜色
			SetTitleBackColor(e.Graphics);
		}

        /// <summary>
        /// 绘制标题栏的背景颜色
        /// </summary>
        private void SetTitleBackColor(Graphics graphics)
        {
            // Fills a triangle right of the label that forms the tab's slanted edge. With icon 16,
            // label 112, top padding 5 and title height 16, the points are (128,5), (128,21) and
            // (144,21).
            graphics.FillPolygon(
						new SolidBrush(ApplicationConstants.SectionBackColor),
						new Point[]{new Point(pictureBoxTagExpand.Width + labelTitle.Width, this.Padding.Top),
									new Point(pictureBoxTagExpand.Width + labelTitle.Width, panelTitle.Height + this.Padding.Top),
									new Point(pictureBoxTagExpand.Width + labelTitle.Width + panelTitle.Height, panelTitle.Height + this.Padding.Top)
						});
        }
        /// <summary>
        /// 绘制选中行或段的边框纹路
        /// </summary>
        private void DrawBorder(Graphics graphics)
        {
            // The outline runs down the left side, across the bottom, up the right side to the
            // title's bottom, left to the slanted tab end, then up to the label's end. The 4-pixel
            // pen is centred on these lines, so at the control's outer edges half of it falls
            // outside and is clipped.
            Pen pen = new Pen(new SolidBrush(ApplicationConstants.SelectedSectionBorderColor), 4);
            graphics.DrawPolygon(pen,
            	new Point[] { 
					 	new Point(0, this.Padding.Top),
					 	new Point(0, this.Height),
					 	new Point(this.Width, this.Height),
					 	new Point(this.Width, panelTitle.Height + this.Padding.Top),
            		 	new Point(pictureBoxTagExpand.Width + labelTitle.Width + panelTitle.Height, panelTitle.Height + this.Padding.Top),
            		 	new Point(pictureBoxTagExpand.Width + labelTitle.Width, this.Padding.Top)
            		});
        }
        #endregion

		/// <summary>
		/// 设置高度
		/// </summary>
		void designObject_Resize(object sender, EventArgs e)
		{
			// Any row resize recomputes the section height, so rows that grow push the section
			// taller.
			this.SetHeight();
		}

        /// <summary>
        /// 添加行
        /// </summary>
        private void AddChild(ILayoutElement newLayoutElement)
        {
            // A null element is ignored. Parent is set on the element before it is added to the
            // section.
            if (newLayoutElement == null) return;
            newLayoutElement.Parent = this.sectionLayoutElement;
            this.sectionLayoutElement.AddChild(newLayoutElement);
        }
		#endregion

        /// <summary>
        /// 段的选择事件
        /// </summary>
		void panelContent_Click(object sender, EventArgs e)
		{
			// Clicking the content or the title selects the section itself.
			FireSelected();
		}

		/// <summary>
		/// 段面板的选择事件
		/// </summary>
		void panelTitle_Click(object sender, EventArgs e)
		{
			FireSelected();
		}
		/// <summary>
		/// 发生段的选择事件
		/// </summary>
		private void FireSelected()
		{
            // Only the flag is set here, with no Refresh, so the border appears at the next paint.
            // Giving the panel focus takes focus away from other designer controls.
            IsSelected = true;
			panelContent.Select();
			if (Selected != null)
				Selected(this, new EventArgs());
		}

        /// <summary>
        /// 发出某个对象的选择事件
		/// </summary>
		private void FireSelected(object sender)
		{
			// The sender is forwarded unchanged instead of this section.
			if (Selected != null)
				Selected(sender, EventArgs.Empty);
		}

        /// <summary>
        /// 选择自身设计器
        /// </summary>
        public void Select()
        {
            // Unlike FireSelected, this repaints at once and raises no event.
            IsSelected = true;
            Refresh();
        }

        #endregion

        #region 右键菜单
        /// <summary>
        /// 添加行
        /// </summary>
        private void addRowToolStripMenuItem_Click(object sender, EventArgs e)
        {
            RowLayoutElement rowLayoutElement = new RowLayoutElement();
            // A fresh GUID string gives each added row a distinct name.
            rowLayoutElement.Name = Guid.NewGuid().ToString();

            this.AddChild(rowLayoutElement);
        }

        /// <summary>
        /// 属性
        /// </summary>
        private void showPropertyToolStripMenuItem_Click(object sender, EventArgs e)
        {
            IDesignObject designObject = this;
            // GetInstance returns one shared form, and Show(this) is called only when the form is
            // hidden.
            PropertyDesingObjectForm propertyForm = PropertyDesingObjectForm.GetInstance();
            propertyForm.SetDesignObject(designObject);
            
            if (!propertyForm.Visible)
            {
                propertyForm.Show(this);
            }

            this.Refresh();
        }
        #endregion

        #region 拖拉事件

		private void panelContent_DragDrop(object sender, DragEventArgs e)
		{
			this.DealDragDrop(e);
		}

		private void panelContent_DragOver(object sender, DragEventArgs e)
		{
			this.DealDragOver(e);
		}

		private void panelTitle_DragDrop(object sender, DragEventArgs e)
		{
			this.DealDragDrop(e);
		}

		private void panelTitle_DragOver(object sender, DragEventArgs e)
		{
			this.DealDragOver(e);
		}

		private void labelTitle_DragDrop(object sender, DragEventArgs e)
		{
			this.DealDragDrop(e);
		}

		private void labelTitle_DragOver(object sender, DragEventArgs e)
		{
			this.DealDragOver(e);
		}

		private void DealDragOver(DragEventArgs e)
		{
			ILayoutElement layoutElement = DesignObjectHelper.GetLayoutElementFromDragData(e.Data);
			// Copy is tested first, so a drag source that allows both Copy and Move is handled as
			// a toolbox item. Effect keeps its default when no branch matches, which refuses the
			// drop.
			if((e.AllowedEffect & DragDropEffects.Copy) == DragDropEffects.Copy)
			{
				// 工具栏上的元素
				if (layoutElement is RowLayoutElement
					|| layoutElement is SectionLayoutElement)
				{
					e.Effect = DragDropEffects.Copy;
				}
			}
			// 设计面板上的元素的移动
			else if((e.AllowedEffect & DragDropEffects.Move) == DragDropEffects.Move)
			{
				// Refuses dragging this section onto itself, or a row that already belongs to this
				// section.
				if (this.sectionLayoutElement.Equals(layoutElement)) return;
				if (layoutElement.Parent.Equals(this.sectionLayoutElement)) return;
				// 只有行能够移动到段面板内
				if (layoutElement is RowLayoutElement
					|| layoutElement is SectionLayoutElement)
				{
					e.Effect = DragDropEffects.Move;
				}
			}
		}

		private void DealDragDrop(DragEventArgs e)
		{
			ILayoutElement layoutElement = DesignObjectHelper.GetLayoutElementFromDragData(e.Data);
			// 复制
			if((e.AllowedEffect & DragDropEffects.Copy) == DragDropEffects.Copy)
			{
				// 只有行能够移动到段面板内
				if(layoutElement is RowLayoutElement)
				{
					// A toolbox row is appended to this section.
					AddChild(layoutElement);
				}
				else if(layoutElement is SectionLayoutElement)
				{
					// A toolbox section is created through the helper in the parent object and
					// placed before this one; a null result cancels the drop.
					SectionLayoutElement sectionLayoutElement = DesignObjectHelper.AddSection(ParentObject);

					if (sectionLayoutElement == null)
						return;

					// The local variable hides the field, so this.sectionLayoutElement here means
					// this section's own element.
					this.sectionLayoutElement.InsertBefore(sectionLayoutElement);
				}
			}
			// 移动
			else if((e.AllowedEffect & DragDropEffects.Move) == DragDropEffects.Move)
			{
				if(this.sectionLayoutElement.Equals(layoutElement)) return;

				// 只有行能够移动到段面板内
				if(layoutElement is RowLayoutElement)
				{
					// The row is detached from its old parent before being added here, so it never
					// has two parents.
					layoutElement.Remove();
					AddChild(layoutElement);
				}
				else if(layoutElement is SectionLayoutElement)
				{
					// A dragged section is placed before this section.
					this.LayoutElement.MoveBefore(layoutElement);
				}

			}
		}
		#endregion

		#region 面板鼠标双击事件
		/// <summary>
		/// 选中并点击事件
		/// </summary>
		private void DesignObject_MouseMove(object sender, MouseEventArgs e)
		{
			DesignObjectHelper.OnMouseMove(this, e);
		}

		private void DesignObject_MouseDown(object sender, MouseEventArgs e)
		{
			// Selection is raised before the helper handles the press, so the section is selected
			// before any drag handling starts.
			FireSelected();
			DesignObjectHelper.OnMouseDown(this, e);
		}

		private void DesignObject_MouseUp(object sender, MouseEventArgs e)
		{
            DesignObjectHelper.OnMouseUp();
		}

        /// <summary>
        /// 面板中的控件移除时重新设置高度
        /// </summary>
        private void panelContent_ControlRemoved(object sender, ControlEventArgs e)
        {
            // Fires when Remove(RowDesignObject) takes a row out, so the section shrinks to match.
            SetHeight();
        }

        private void pictureBoxTitleLeft_Click(object sender, EventArgs e)
        {
            TagContentPanel();
        }

        private void labelTitle_MouseEnter(object sender, EventArgs e)
        {
            // The cursor saved here is restored by labelTitle_MouseLeave.
            backupCursor = Cursor.Current;
            Cursor = Cursors.Hand;
        }
        private void labelTitle_MouseLeave(object sender, EventArgs e)
        {
            Cursor = backupCursor;
        }
        #endregion
        /// <summary>
        /// 取消选择
        /// </summary>
        public void UnSelect()
        {
            // Clears the selection on every row before the section itself, then repaints to erase
            // the border.
            foreach (RowDesignObject rowDesignObject in panelContent.Controls)
            {
                rowDesignObject.UnSelect();
            }
            IsSelected = false;
            Refresh();
        }

        /// <summary>
        /// 段设计器的选择标识符
        /// </summary>
        public bool IsSelected
        {
            get
            {
                return isSelected;
            }
            set
            {
                isSelected = value;
            }
        }

        /// <summary>
        /// 移除行
        /// </summary>
        internal void Remove(RowDesignObject rowDesignObject)
        {
            // Removing the control raises panelContent_ControlRemoved, which recomputes the
            // height.
            panelContent.Controls.Remove(rowDesignObject);
        }

        /// <summary>
        /// 选择行设计器
        /// </summary>
        /// <param name="layoutElement"></param>
        internal void Select(ILayoutElement layoutElement)
        {
            foreach (RowDesignObject item in panelContent.Controls)
            {
                // Rows are matched by Equals on their layout elements, and the loop stops at the
                // first match.
                if (item.LayoutElement.Equals(layoutElement))
                {
                    item.Select();
                    this.Refresh();
                    break;
                }
            }
        }

        private void pictureBoxTagExpand_MouseDown(object sender, MouseEventArgs e)
        {
            // Pressing on the expand icon selects the section; its Click handler then toggles
            // expansion.
            FireSelected();
        }

        public Panel PanelTitle;
        public Panel PanelContent;

        private IDesignObject parentObject = null;
 
        /// <summary>
        /// 段设计器左边的间距大小
        /// </summary>
	    public int GetSectionDesignLeftPadding()
	    {
	        // With the designer paddings this is 5 + 1 = 6, and the right padding below works out
	        // the same.
	        return panelContent.Padding.Left + this.Padding.Left;
	    }
        /// <summary>
        /// 段设计器右边的间距大小
        /// </summary>
        public int GetSectionDesignRightPadding()
        {
            return panelContent.Padding.Right + this.Padding.Right;
        }

        private bool isSelected;
        private bool isDataBinding;
    }
}
