/*
 * Shows a collapsible side panel holding a TreeView, filled either from a DataTable of rows linked
 * by ID and parent-ID columns, from nested XML nodes, or from a two-level XML menu. InitControl
 * reads the column names and options from XML, and one of the CreateTree overloads or
 * BuildMenuTreeview must then be called to add a root node and build children under it. The Tag
 * strings on btnClose and btnDock act as shared state between the click handlers and the mouse
 * enter and leave overrides that shrink the panel to 5 pixels and restore it. Selection and
 * double-click are both forwarded to subscribers through the NodeSelect event.
 */
using System;
using System.Drawing;
using System.Xml;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components
{
	public class Function : System.Windows.Forms.Panel
	{
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.Button btnDock;
		private System.Windows.Forms.Button btnClose;
		private System.Windows.Forms.Panel _panel;
		private System.Windows.Forms.TreeView tvw;
		
		/// <summary>
		/// TreeView节点显示的字段 一般为 Code 或 Name
		/// </summary>
		private string sCaptionColumn;
		/// <summary>
		/// DataTable中表示PID的字段名
		/// </summary>
		private string sParentColumn;
		/// <summary>
		/// DataTable中表示ID的字段名
		/// </summary>
		private string sIdColumn;
		/// <summary>
		/// 对应TreeView控件的DataSource
		/// </summary>
		private System.Data.DataTable dt;
		/// <summary>
		/// DataTable中参加treeview is显示菜单吗
		/// </summary>
		private bool bShowMenu;
		/// <summary>
		/// Width saved just before the panel is collapsed to 5 pixels, so OnMouseEnter can restore
		/// it.
		/// </summary>
		private int srcWidth;
		/// <summary>
		/// Raised both after a selection changes and on a double-click, with the TreeView event
		/// args wrapped in gerenalEventAgrs.
		/// </summary>
		public event CustomEventHandler NodeSelect;
		/// <summary>
		/// Filled by AddIconToImageList in a fixed order: 0 closed folder, 1 open folder, 2
		/// desktop. The tree and the root nodes refer to these by index.
		/// </summary>
		private System.Windows.Forms.ImageList imgList = new System.Windows.Forms.ImageList();

		private string sTemplate="";
		private string sTable = "";

		public Function()
		{
			// 该调用是 Windows.Forms 窗体设计器所必需的。
			InitializeComponent();

			// Icons must be loaded before the tree uses their indices, and the control box must
			// exist before InitTreeView, which places the tree below _panel.
			InitMainPanel();
		}

		/// <summary>
		/// 清理所有正在使用的资源。
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region 组件设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器
		/// 修改此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
		}
		#endregion

		/// <summary>
		/// Builds the child controls in code, outside the designer method.
		/// </summary>
		private void InitMainPanel()
		{
			this.AddIconToImageList();
			this.InitControlBox();
			this.InitTreeView();
		}

		private void InitControlBox()
		{
			this._panel = new System.Windows.Forms.Panel();
			this._panel.Left = 0;
			this._panel.Top = 0;
			// The strip is 14 pixels high; the tree is placed 2 pixels below it and OnResize
			// repeats the same layout.
			this._panel.Height = 14;
			this._panel.Width = this.Width;
			this._panel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.Controls.Add(this._panel);

			Point p = new Point();
			// Buttons are placed from the right edge using the width at construction time. With a
			// width of 200, the dock button is at x=170 and the close button at x=187. The Right
			// anchor keeps them there as the panel resizes.
			p.X = this.Width - 30;
			p.Y = 0;

			this.btnDock = new Button();
			this.btnDock.FlatStyle = FlatStyle.Popup;
			this.btnDock.Image = ResourceHelper.LoadBitmap(this.GetType(),"UDRP.Retail.UserControls.Icon.Dock2.ico");
			// "Hide" turns on auto-collapse in OnMouseLeave. btnDock_Click toggles it with "Dock".
			this.btnDock.Tag = "Hide";
			this.btnDock.Location = p;
			this.btnDock.Size = new Size(13,12);
			this.btnDock.Name = "btnDock";
			this.btnDock.TabIndex = 10;
			this.btnDock.Text = "";
			this.btnDock.TabStop = false;
			this.btnDock.Click += new System.EventHandler(this.btnDock_Click);
			this.btnDock.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
			// Hidden, so the dock state stays "Hide" unless btnDock_Click is invoked some other
			// way.
			this.btnDock.Visible = false;
			this._panel.Controls.Add(this.btnDock);

			p.X = this.Width - 13;
			p.Y = 0;
			this.btnClose = new Button();
			this.btnClose.FlatStyle = FlatStyle.Popup;
			this.btnClose.Image = ResourceHelper.LoadBitmap(this.GetType(),"UDRP.Retail.UserControls.Icon.Close.ico");
			// "Open" means the panel is at full width. btnClose_Click and OnMouseLeave set it to
			// "Close", and OnMouseEnter checks for it before restoring.
			this.btnClose.Tag = "Open";
			this.btnClose.Location = p;
			this.btnClose.Size = new Size(13,12);
			this.btnClose.Name = "btnClose";
			this.btnClose.TabIndex = 10;
			this.btnClose.Text = "";
			this.btnClose.TabStop = false;
			this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
			this.btnClose.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
			this._panel.Controls.Add(this.btnClose);
		}

		private void InitTreeView()
		{
			this.tvw = new System.Windows.Forms.TreeView();
			

			this.tvw.Top = this._panel.Top + this._panel.Height + 2;
			this.tvw.Left = 0;
			// Fills the height left below the strip, minus a 3-pixel margin. With a height of 100,
			// the tree gets Top 16 and Height 81.
			this.tvw.Height = this.Height - tvw.Top - 3;
			this.tvw.Width = this.Width;
			this.tvw.Anchor = (AnchorStyles.Top|AnchorStyles.Bottom|AnchorStyles.Left);
			this.tvw.ImageList = this.imgList;
			// Unselected nodes show the closed icon (0) and the selected node shows the open icon
			// (1).
			this.tvw.ImageIndex = 0;
			this.tvw.SelectedImageIndex = 1;
			this.tvw.Scrollable = true;
			this.tvw.LabelEdit = false;
			this.tvw.AfterSelect += new TreeViewEventHandler(this.ExTreeView_AfterSelect);
			this.tvw.DoubleClick += new EventHandler(tvw_DoubleClick);
			this.tvw.Name = "tvw";
			this.Controls.Add(this.tvw);
		}

		private void AddIconToImageList()
		{
			this.imgList.Images.Add(ResourceHelper.LoadIcon(this.GetType(), "UDRP.Retail.UserControls.Icon.tvwClose.ICO" ));
			this.imgList.Images.Add(ResourceHelper.LoadIcon(this.GetType(), "UDRP.Retail.UserControls.Icon.tvwOpen.ICO" ));
			this.imgList.Images.Add(ResourceHelper.LoadIcon(this.GetType(), "UDRP.Retail.UserControls.Icon.Desktop.ICO"));
		}
		
		private void ExTreeView_AfterSelect(object sender, TreeViewEventArgs e)
		{
			// Forwards the selection to subscribers as a NodeSelect event carrying the control
			// name, type name and original args.
			this.tvw.SelectedNode = e.Node;
			if (NodeSelect != null)
				NodeSelect(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "NodeSelect", e));
		}

		/// <summary>
		/// 初始化控件
		/// </summary>
		/// <param name="no"></param>
		public void InitControl(XmlNode no)
		{
			// Each child element gives its setting in a Value attribute. Unknown element names are
			// skipped, and if a name repeats, the last one wins.
			foreach (System.Xml.XmlNode nodeChild in no.ChildNodes)
			{
				switch (nodeChild.Name) 
				{
					case "Template":
						this.sTemplate = nodeChild.Attributes["Value"].Value;
						break;
					case "IDColumn":
						this.IDColumn = nodeChild.Attributes["Value"].Value;
						break;
					case "ParentColumn":
						this.ParentColumn = nodeChild.Attributes["Value"].Value;
						break;
					case "CaptionColumn":
						this.CaptionColumn = nodeChild.Attributes["Value"].Value;
						break;
					case "Table":
						this.TreeTable = nodeChild.Attributes["Value"].Value;
						break;
					case "ShowMenu":
						string s = string.Empty;
						s = nodeChild.Attributes["Value"].Value;
						// Convert.ToBoolean accepts "true" or "false" in any letter case and
						// throws FormatException for other text.
						ShowMenu = Convert.ToBoolean(s);
						break;
				}
			}
		}

		//创建树
		public void CreateTree(int i)
		{
			object obj = "";
			string sql = "<Sql><Tree>select * from "+this.TreeTable+"</Tree></Sql>";
			DataSet ds = new DataSet();
			if (obj.ToString()!="")
			{
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0207);
				return;
			}
			
			dt=ds.Tables["Tree"];
			// Root node with ID "0001", the parent value that BuildTreeView then matches in the
			// rows.
			TreeViewItem tvitem = new TreeViewItem("0001","''","桌面",2,2);
			this.tvw.Nodes.Add(tvitem);
			this.BuildTreeView(tvitem,"0001");

			ds.Dispose();
		}
		
		public void CreateTree(System.Xml.XmlNode node)
		{
			string id = node.Attributes["ID"].Value;
			string pid = node.Attributes["PID"].Value;
			string text = node.Attributes["Text"].Value;
			// The XML node itself becomes the root, and its descendants are added recursively by
			// the XmlNode overload of BuildTreeView.
			TreeViewItem tvitem = new TreeViewItem(id,pid,text);
			this.tvw.Nodes.Add(tvitem);
			this.BuildTreeView(node,tvitem);
		}
		
		public void CreateTree(DataTable dtTree)
		{
			// Keeps the table for BuildTreeView. Top-level rows must carry "0001" in the parent
			// column, because the root is a plain TreeNode with an empty Tag.
			this.dt = dtTree;
			TreeNode root = new TreeNode("桌面",2,2);
			root.Tag= "";
			this.tvw.Nodes.Add(root);
			this.BuildTreeView("0001",root);
		}

		/// <summary>
		/// 从Xml文件中读取菜单信息，生成菜单
		/// </summary>
		/// <param name="Root">菜单的根节点</param>
		public void BuildMenuTreeview(System.Xml.XmlElement Root)
		{
			// Only two menu levels are built: the root's children and their children. Items
			// captioned "-" are skipped, and so are the children under them.
			TreeViewItem item = new TreeViewItem("0001","''","桌面",2,2);
			this.tvw.Nodes.Add(item);
			//建立菜单的前两级
			foreach(System.Xml.XmlNode n in Root.ChildNodes)
			{
				string text = RemoveAcc(n.Attributes["Caption"].Value);
				string index = n.Attributes["Index"].Value;
				string key = n.Attributes["Key"].Value;
				if(!text.Equals("-"))
				{
					// The Index attribute becomes the node id, and the Key attribute is stored in
					// Tag, where NodeID reads it.
					TreeViewItem tvitem=new TreeViewItem(index,"0001",text);
					tvitem.Tag = key;
					item.Nodes.Add(tvitem);

					//建立子目录
					foreach(System.Xml.XmlNode n2 in n.ChildNodes)
					{
						text = RemoveAcc(n2.Attributes["Caption"].Value);
						string id = n2.Attributes["Index"].Value;
						key = n2.Attributes["Key"].Value;
						if(!text.Equals("-"))
						{
							
							TreeViewItem tvitem2 =new TreeViewItem(id,index,text);
							tvitem2.Tag = key;
							tvitem.Nodes.Add(tvitem2);
						
						}
					}
				}
			}
		}

		/// <summary>
		/// 去掉目录上的快捷键信息
		/// </summary>
		/// <param name="s">菜单的文字</param>
		/// <returns>去掉快捷键信息</returns>
		private string RemoveAcc(string s)
		{
			// Cuts the caption at the first "(", so "File(&F)" becomes "File". A "(" at position 0
			// gives k=0, and the text is returned unchanged.
			int k = s.IndexOf("(");
			if(k>0)
			{
				return s.Substring(0,k);
			}
			else
			{
				return s;
			}
		}

		/// <summary>
		/// Adds every row of dt whose parent column equals ParentID as a child, then recurses with
		/// that row's ID. Every level scans all rows, and the parent links must form a tree, since
		/// recursion stops only when no row names the current ID as its parent.
		/// </summary>
		private void BuildTreeView(System.Windows.Forms.TreeNode treeNode ,string ParentID)
		{
			foreach(DataRow dr in dt.Rows)
			{
				string ID = dr[this.IDColumn].ToString();
				string PID = dr[this.ParentColumn].ToString();
				string caption = dr[this.CaptionColumn].ToString();
				if (PID == ParentID)
				{
					TreeViewItem tvitem = new TreeViewItem(ID,PID,caption);
					treeNode.Nodes.Add(tvitem);
					this.BuildTreeView(tvitem,ID);
				}
			}
		}

		/// <summary>
		/// Same recursion as the overload above, but it builds plain TreeNodes with the caption as
		/// text and the row ID stored in Tag.
		/// </summary>
		private void BuildTreeView(string ParentID, TreeNode ParentNode)
		{
			string ID;
			string pid;
			string caption;
			TreeNode tn;

			foreach(DataRow dr in this.dt.Rows)
			{
				ID = dr[this.IDColumn].ToString();
				pid = dr[this.ParentColumn].ToString();
				caption = dr[this.CaptionColumn].ToString();
				if (pid == ParentID)
				{
					tn = new TreeNode(caption);
					tn.Tag = ID;
					ParentNode.Nodes.Add(tn);
					this.BuildTreeView(ID,tn);
				}
			}
		}

		/// <summary>
		/// Reads ID, PID and Text attributes from each child element and recurses into it to mirror
		/// the XML nesting.
		/// </summary>
		private void BuildTreeView(System.Xml.XmlNode xmlNode,System.Windows.Forms.TreeNode treeNode)
		{
			foreach(System.Xml.XmlNode xmlTmp in xmlNode.ChildNodes)
			{
				string id = xmlTmp.Attributes["ID"].Value;
				string pid = xmlTmp.Attributes["PID"].Value;
				string text = xmlTmp.Attributes["Text"].Value;
				TreeViewItem tvitem =new TreeViewItem(id,pid,text);
				treeNode.Nodes.Add(tvitem);
				if (xmlNode.HasChildNodes)
					this.BuildTreeView(xmlTmp,tvitem);
			}
		}

		/// <summary>
		/// Returns the selected node's Tag as text, or "" when nothing is selected. Setting it has
		/// no effect without a selection.
		/// </summary>
		public string NodeID
		{
			get
			{
				if (this.tvw.SelectedNode != null)
					return this.tvw.SelectedNode.Tag.ToString();
				else
					return "";
			}
			set
			{
				if (this.tvw.SelectedNode != null)
					this.tvw.SelectedNode.Tag=value;
					
			}
		}

		public string TreeTable
		{
			get 
			{
				return sTable; 
			}
			set 
			{
				sTable = value;
			}
		}

		/// <summary>
		/// TreeView
		/// </summary>
		public string CaptionColumn
		{
			get 
			{
				return sCaptionColumn; 
			}
			set 
			{
				sCaptionColumn = value;
			}
		}
		
		/// <summary>
		/// menu item id column
		/// </summary>
		public string IDColumn
		{
			get 
			{
				return this.sIdColumn; 
			}
			set 
			{
				this.sIdColumn = value;
			}
		}
		public string ParentColumn
		{
			get 
			{
				return sParentColumn; 
			}
			set 
			{
				this.sParentColumn = value;
			}
		}
		
		public string Template
		{
			get 
			{
				return this.sTemplate;
			}
			set 
			{
				this.sTemplate = value;
			}
		}
		
		/// <summary>
		/// Datatable中参加menu item的column
		/// </summary>
		public bool ShowMenu
		{
			get 
			{
				return this.bShowMenu;
			}
			set 
			{
				this.bShowMenu = value;
				
			}
		}

		/// <summary>
		/// Always reads as empty, and assignments are discarded.
		/// </summary>
		public string Caption
		{
			get 
			{
				return "";
			}
			set 
			{
			}
		}

		/// <summary>
		/// Repeats the layout from InitControlBox and InitTreeView for the new size, so the strip,
		/// the buttons and the tree follow the panel's width.
		/// </summary>
		protected override void OnResize(EventArgs e)
		{
			base.OnResize (e);
			this._panel.Left = 0;
			this._panel.Top = 0;
			this._panel.Height = 14;
			this._panel.Width = this.Width;
			Point p = new Point();
			p.X = this.Width - 30;
			p.Y = 0;
			this.btnDock.Location = p;
			this.btnDock.Size = new Size(13,12);

			p.X = this.Width - 13;
			p.Y = 0;
			this.btnClose.Location = p;
			this.btnClose.Size = new Size(13,12);

			this.tvw.Top = this._panel.Top + this._panel.Height + 2;
			this.tvw.Left = 0;
			this.tvw.Height = this.Height - tvw.Top - 3;
			this.tvw.Width = this.Width;
		}


		/// <summary>
		/// Restores the saved width only when the panel was collapsed, as marked by the "Close"
		/// tag.
		/// </summary>
		protected override void OnMouseEnter(EventArgs e)
		{
			if (this.btnClose.Tag.Equals("Close"))
			{
				this.btnClose.Tag = "Open";
				this.Width = this.srcWidth;
			}
			base.OnMouseEnter (e);
		}

		protected override void OnMouseLeave(EventArgs e)
		{
			if (this.btnDock.Tag.Equals("Hide"))
			{
				// Collapses only while auto-collapse is on and the panel fails to take focus. It
				// keeps the current width in srcWidth so OnMouseEnter can restore it.
				if (! this.Focus())
				{
					this.srcWidth = this.Width;
					this.Width = 5;
					this.btnClose.Tag = "Close";
				}
			}				
			base.OnMouseLeave (e);
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove (e);
		}

		private void btnDock_Click(object sender, EventArgs e)
		{
			// Toggles between "Dock" and "Hide" and swaps the button image to match the new state.
			if (this.btnDock.Tag.Equals("Dock"))
			{
				this.btnDock.Image = ResourceHelper.LoadBitmap(this.GetType(),"UDRP.Retail.UserControls.Icon.Dock2.ico");
				this.btnDock.Tag = "Hide";
			}
			else
			{
				this.btnDock.Image = ResourceHelper.LoadBitmap(this.GetType(),"UDRP.Retail.UserControls.Icon.Dock1.ico");
				this.btnDock.Tag = "Dock";
			}
		}

		private void btnClose_Click(object sender, EventArgs e)
		{
			// Collapses right away. Moving the mouse back over the panel restores it through
			// OnMouseEnter.
			this.srcWidth = this.Width;
			this.Width = 5;
			this.btnClose.Tag = "Close";
		}
		private void tvw_DoubleClick(object sender, System.EventArgs e)
		{
			// Wraps the current selection, which can be null, as a mouse action so double-click
			// subscribers get the same event shape as AfterSelect.
			System.Windows.Forms.TreeViewEventArgs toref = new TreeViewEventArgs(this.tvw.SelectedNode, TreeViewAction.ByMouse);
			if (NodeSelect != null)
				NodeSelect(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "NodeSelect", toref));
		}
	}
}
