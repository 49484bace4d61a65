/*
 * Dialog that collects a packing method, a box count and per-color and per-size quantities from a
 * grid, then packs them into an XML element for its caller. The constructor builds the controls,
 * replaces their texts with resource strings, and sets up the reference pickers and the grid. On
 * OK, the grid rows are checked and the quantities validated before FormToXml writes the result
 * into xmlSpecElement and DealSucceeded is set. Cancel clears the flag. Callers set ProductID
 * before the user confirms, and read xmlSpecElement only when DealSucceeded is true.
 */
namespace UFIDA.Retail.Components
{
	using System;
	using System.Drawing;
	using System.ComponentModel;
	using System.Windows.Forms;
	using System.Xml;
	using UFIDA.Retail.Common;
	using UFIDA.Retail.Utility;

	/// <summary>
	/// 规格编辑
	/// </summary>
	public class frmSpec : System.Windows.Forms.Form
	{
		private RefControl refTrunk;
		private RefControl refSize;
		private ExTextBox txtTrunkQuantity;
		private System.Windows.Forms.Button btnOK;
		private System.Windows.Forms.Button btnCancel;
		/// <summary>
		/// Result built by FormToXml; it holds the root Data element of a freshly created document.
		/// </summary>
		private System.Xml.XmlElement m_xmlSpecElement;
		/// <summary>
		/// Becomes true only after OK passes both checks and the XML has been written.
		/// </summary>
		private bool m_bDealSucceeded = false;

		private string m_sProductID = "";

		/// <summary>
		/// Rows are read by column position: 0, 2 and 3 are copied into the XML, and 4 holds the
		/// quantity that is summed.
		/// </summary>
		private System.Data.DataSet ds;
		private ExUltraGrid Grid;
		private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
		private System.ComponentModel.Container components = null;

		public frmSpec()
		{
			InitializeComponent();
			// Runs after InitializeComponent so the resource strings replace the designer's
			// hard-coded captions and tooltips.
			ApplyUIText();
			this.BackColor = Style.Instance.MainFormColor;
			// Sets the picker templates, the default box count and the grid layout; the grid must
			// be initialized here before any row is read.
			InitForm();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if( components != null )
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmSpec));
			this.btnOK = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.refSize = new UFIDA.Retail.Components.RefControl();
			this.refTrunk = new UFIDA.Retail.Components.RefControl();
			this.txtTrunkQuantity = new UFIDA.Retail.Components.ExTextBox();
			this.Grid = new UFIDA.Retail.Components.ExUltraGrid();
			this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
			((System.ComponentModel.ISupportInitialize)(this.Grid)).BeginInit();
			this.flowLayoutPanel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// btnOK
			// 
			this.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.btnOK.Image = ((System.Drawing.Image)(resources.GetObject("btnOK.Image")));
			this.btnOK.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.btnOK.Location = new System.Drawing.Point(279, 3);
			this.btnOK.Name = "btnOK";
			this.btnOK.Size = new System.Drawing.Size(72, 24);
			this.btnOK.TabIndex = 5;
			this.btnOK.Text = "确定(&O)";
			this.btnOK.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			// 
			// btnCancel
			// 
			this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.btnCancel.Image = ((System.Drawing.Image)(resources.GetObject("btnCancel.Image")));
			this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.btnCancel.Location = new System.Drawing.Point(357, 3);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(72, 24);
			this.btnCancel.TabIndex = 6;
			this.btnCancel.Text = "取消(&C)";
			this.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// refSize
			// 
			this.refSize.AutoCaptionWidth = false;
			this.refSize.BackText = "";
			this.refSize.Caption = "颜色";
			this.refSize.ControlValue = null;
			this.refSize.EnableControl = "True";
			this.refSize.InincludedSQL = "";
			this.refSize.LMark = "";
			this.refSize.Location = new System.Drawing.Point(240, 8);
			this.refSize.MultiSelect = 0;
			this.refSize.Name = "refSize";
			this.refSize.Operator = "";
			this.refSize.PageNumber = null;
			this.refSize.ParentCondition = "";
			this.refSize.RefID = null;
			this.refSize.RefName = "";
			this.refSize.RefNo = null;
			this.refSize.RMark = "";
			this.refSize.Size = new System.Drawing.Size(176, 20);
			this.refSize.TabIndex = 1;
			this.refSize.TempalteID = "";
			this.refSize.ToolTips = "颜色";
			// 
			// refTrunk
			// 
			this.refTrunk.AutoCaptionWidth = false;
			this.refTrunk.BackText = "";
			this.refTrunk.Caption = "装箱方式";
			this.refTrunk.ControlValue = null;
			this.refTrunk.EnableControl = "True";
			this.refTrunk.InincludedSQL = "";
			this.refTrunk.LMark = "";
			this.refTrunk.Location = new System.Drawing.Point(16, 8);
			this.refTrunk.MultiSelect = 0;
			this.refTrunk.Name = "refTrunk";
			this.refTrunk.Operator = "";
			this.refTrunk.PageNumber = null;
			this.refTrunk.ParentCondition = "";
			this.refTrunk.RefID = null;
			this.refTrunk.RefName = "";
			this.refTrunk.RefNo = null;
			this.refTrunk.RMark = "";
			this.refTrunk.Size = new System.Drawing.Size(176, 20);
			this.refTrunk.TabIndex = 0;
			this.refTrunk.TempalteID = "";
			this.refTrunk.ToolTips = "装箱方式";
			// 
			// txtTrunkQuantity
			// 
			this.txtTrunkQuantity.AutoCaptionWidth = false;
			this.txtTrunkQuantity.AutoTitleWidth = "False";
			this.txtTrunkQuantity.Caption = "箱　　数";
			this.txtTrunkQuantity.EnableControl = "True";
			this.txtTrunkQuantity.Location = new System.Drawing.Point(16, 40);
			this.txtTrunkQuantity.Name = "txtTrunkQuantity";
			this.txtTrunkQuantity.PasswordChar = "\0";
			this.txtTrunkQuantity.Size = new System.Drawing.Size(176, 20);
			this.txtTrunkQuantity.TabIndex = 2;
			this.txtTrunkQuantity.TextDataType = "text";
			this.txtTrunkQuantity.TextMaxLen = "256";
			this.txtTrunkQuantity.ToolTips = "箱　　数";
			this.txtTrunkQuantity.Validation = false;
			// 
			// Grid
			// 
			this.Grid.DataMember = "";
			this.Grid.Location = new System.Drawing.Point(8, 72);
			this.Grid.Name = "Grid";
			this.Grid.Size = new System.Drawing.Size(416, 228);
			this.Grid.TabIndex = 3;
			// 
			// flowLayoutPanel1
			// 
			this.flowLayoutPanel1.Controls.Add(this.btnCancel);
			this.flowLayoutPanel1.Controls.Add(this.btnOK);
			this.flowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.flowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
			this.flowLayoutPanel1.Location = new System.Drawing.Point(0, 315);
			this.flowLayoutPanel1.Name = "flowLayoutPanel1";
			this.flowLayoutPanel1.Size = new System.Drawing.Size(432, 39);
			this.flowLayoutPanel1.TabIndex = 7;
			// 
			// frmSpec
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 14);
			this.ClientSize = new System.Drawing.Size(432, 354);
			this.Controls.Add(this.flowLayoutPanel1);
			this.Controls.Add(this.refSize);
			this.Controls.Add(this.refTrunk);
			this.Controls.Add(this.txtTrunkQuantity);
			this.Controls.Add(this.Grid);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmSpec";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "规格编辑";
			((System.ComponentModel.ISupportInitialize)(this.Grid)).EndInit();
			this.flowLayoutPanel1.ResumeLayout(false);
			this.ResumeLayout(false);

		}

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			m_bDealSucceeded = false;
			this.Close();
		}

		private void btnOK_Click(object sender, System.EventArgs e)
		{
			// Validation runs in order, first the line check and then the quantity total; either
			// failure leaves the dialog open with no XML written.
			if (!this.CheckLine())
				return;

			if (!CheckDetailQuantity())
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0293);
				return;
			}

			// The XML is built before the flag is set, so a caller that sees DealSucceeded true
			// always finds xmlSpecElement filled.
			this.FormToXml();
			m_bDealSucceeded = true;
			this.Close();
		}

		public string ProductID 
		{
			get {return m_sProductID;}
			set {m_sProductID = value;}
		}

		public System.Xml.XmlElement xmlSpecElement
		{
			get {return m_xmlSpecElement;}
			set {m_xmlSpecElement = value;}
		}

		public bool DealSucceeded
		{
			get {return m_bDealSucceeded;}
			set {m_bDealSucceeded = value;}
		}

		private bool CheckLine()
		{
			int i = 0;
			// i counts rows from zero and is the number inserted into the warning text.
			foreach(System.Data.DataRow dr in ds.Tables[0].Rows)
			{
				if(!(dr[4].ToString() == null && dr[2].ToString()!="" &&
					dr[0].ToString()!="" && dr[3].ToString()!=""))
				{
					if(dr[4].ToString() == null && dr[2].ToString()!="" && 
						dr[0].ToString()!="" && dr[3].ToString()!="")
					{
						RetailMessageBox.ShowWarning((string.Format(
							UFIDA_Retail_Components.RES_STR_INFO_0294, i.ToString())));
						return false;
					}
				}
				i++;
			}
			return true;
		}

		private bool CheckDetailQuantity()
		{
			double flotTempQuantity = 0;
			foreach(System.Data.DataRow dr in ds.Tables[0].Rows)
			{
				// Every row's quantity is parsed, zeros included; an empty or non-numeric cell
				// makes double.Parse throw.
				flotTempQuantity += double.Parse(dr[4].ToString());
			}

			// With a packing method chosen, box count times the quantity total must be nonzero, so
			// a total of 6 with 0 boxes gives 0 and fails; without a packing method, only the
			// total must be nonzero.
			if(refTrunk.RefID != "")
			{
				if(double.Parse(txtTrunkQuantity.Text) * flotTempQuantity == 0)
				{
					return false;
				}
			}
			else
			{
				if(flotTempQuantity == 0)
				{
					return false;
				}
			}
			return true;
		}

		private void FormToXml()
		{
			XmlDocument xdoc = new XmlDocument();
			
			// Layout of the result: Data holds Article (product ID), Trunk (packing ID, name and
			// number) and Quantity (box count, the rows and the total).
			xdoc.LoadXml("<Data/>");

			XmlElement elm = xdoc.CreateElement("Article");
			xdoc.DocumentElement.AppendChild(elm);
			//save modify information
			elm.SetAttribute("ID", m_sProductID);

			elm = xdoc.CreateElement("Trunk");
			xdoc.DocumentElement.AppendChild(elm);
			elm.SetAttribute("ID", refTrunk.RefID);
			elm.SetAttribute("Name", refTrunk.RefName);
			elm.SetAttribute("No", refTrunk.RefNo);

			elm = xdoc.CreateElement("Quantity");
			xdoc.DocumentElement.AppendChild(elm);
			elm.SetAttribute("flotTrunkQuantity", txtTrunkQuantity.Text);

			// save the grid lines under the quantity node
			GridToNode(elm);

			// The root element stays attached to its document, so callers can reach that document
			// through OwnerDocument.
			m_xmlSpecElement = xdoc.DocumentElement;

			xdoc = null;
		}

		private void GridToNode(XmlElement Node)
		{
			//save value
			XmlElement elm;
			double flotTempQuantity = 0;
			foreach(System.Data.DataRow dr in ds.Tables[0].Rows)
			{
				// Rows with a zero quantity are left out of both the XML and the total.
				if(double.Parse(dr[4].ToString()) != 0)
				{
					elm = Node.OwnerDocument.CreateElement("Row");
					elm.SetAttribute("fchrKindID",dr[0].ToString());
					elm.SetAttribute("fchrColor",dr[2].ToString());
					elm.SetAttribute("fchrSize",dr[3].ToString());
					elm.SetAttribute("Value",dr[4].ToString());
					Node.AppendChild(elm);

					flotTempQuantity += double.Parse(dr[4].ToString());
				}
			}

			// The box count multiplies the total only when it is nonzero: rows of 2 and 3 with 4
			// boxes give 20, while the same rows with 0 boxes give 5.
			if(double.Parse(txtTrunkQuantity.Text) != 0)
				flotTempQuantity = flotTempQuantity * double.Parse(txtTrunkQuantity.Text);

			Node.SetAttribute("flotTotalQuantity",flotTempQuantity.ToString());
		}

		#region 初始化控件
		private void InitForm()
		{
			refSize.TempalteID = "Size";
			refSize.PageNumber = "20";
			refTrunk.TempalteID = "Trunk";
			refTrunk.PageNumber = "20";
			// Default box count; CheckDetailQuantity and GridToNode parse this text as a number.
			txtTrunkQuantity.Text = "0.00";
			InitGrid();
		}
		
		private void InitGrid()
		{
			XmlDocument xdoc = new XmlDocument();
			// Describes four columns mapped to flotNo, fchrColor, fchrSize and flotQuantity;
			// ReadOnlys makes the quantity column the only editable one.
			xdoc.LoadXml("<ListGrid Assembly='1' ControlType='6' Name='MainDataGrid' \r\n\t\t\t" +
				"Captions='序号,颜色,尺码,数量' \r\n\t\t\t" +
				"Aligns='C,L,L,R' \r\n\t\t\t" +
				"Widths='60,90,90,100' \r\n\t\t\t" +
				"MappingNames='flotNo,fchrColor,fchrSize,flotQuantity' \r\n\t\t\t" +
				"Formats=',,,' \r\n\t\t\t" +
				"Controls='No,No,No,No'\r\n\t\t\t" +
				"Properties='No,No,No,No' \r\n\t\t\t" +
				"ColumnType='T,T,T,T'\r\n\t\t\t" +
				"ReadOnlys='1,1,1,0' ReadOnly='0'/>");
			Grid.InitGrid(xdoc.DocumentElement);
		}
		#endregion

		#region 界面文字显示
		private void CustomApplyUIText()
		{			
		}

		private void ApplyUIText()
		{
			this.btnOK.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSpec_btnOK_Text;
			this.btnCancel.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSpec_btnCancel_Text;
			this.refSize.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_frmSpec_refSize_Caption;
			this.refSize.ToolTips = UFIDA_Retail_Components.RES_STR_CONTROL_frmSpec_refSize_ToolTips;
			this.refTrunk.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_frmSpec_refTrunk_Caption;
			this.refTrunk.ToolTips = UFIDA_Retail_Components.RES_STR_CONTROL_frmSpec_refTrunk_ToolTips;
			this.txtTrunkQuantity.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_frmSpec_txtTrunkQuantity_Caption;
			this.txtTrunkQuantity.ToolTips = UFIDA_Retail_Components.RES_STR_CONTROL_frmSpec_txtTrunkQuantity_ToolTips;
			this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSpec_Text;
		}
		#endregion

    }
}
