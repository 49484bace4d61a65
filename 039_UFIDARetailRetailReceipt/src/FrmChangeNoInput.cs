/*
 * Shows a dialog where a pick-up voucher number is entered, looks up the voucher's schemes, and
 * hands the chosen scheme's items back as a DataSet for the receipt screen. Enter or the Query
 * button runs BarCodeQuery, which rejects numbers already in dtRetailDetail and asks the server
 * for matching schemes. With one scheme it fills groupID, changeNoPrice and changeNoItemID and
 * sets isSingle, so btnOK_Click runs at once; with several it expands a grid, and the row
 * selection fills those fields. btnOK_Click checks the scheme's items exist locally, fills
 * dsOutputDetail and closes with DialogResult.OK. Editing the number clears all chosen-scheme
 * state.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Data;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
	/// <summary>
	/// 零售专用提货券号录入(带查询）
	/// </summary>
	public class FrmChangeNoInput : UFIDA.Retail.Components.UFormBase
	{		
		private System.ComponentModel.IContainer components = null;
		private UFIDA.Retail.Components.UTextInfo txtChangeNo;
		private System.Windows.Forms.SplitContainer splitContainer1;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.DataGridViewTextBoxColumn code;
		private System.Windows.Forms.DataGridViewTextBoxColumn 名称;
		private UFIDA.Retail.Components.UButton btnQuery;
		private UFIDA.Retail.Components.UDataGridView uDataGridView1;
		
		/// <summary>
		/// Id of the chosen scheme; empty means none is chosen, which makes Enter query instead of
		/// confirm and makes OK refuse.
		/// </summary>
		public String groupID = string.Empty;
		/// <summary>
		/// Rows already on the receipt, searched by fchrChangeNo so one voucher number cannot be
		/// added twice.
		/// </summary>
		public DataTable dtRetailDetail = null;//开单界面后台内DataTable
		/// <summary>
		/// Stays null until btnOK_Click succeeds; then holds one table named "DTDetail".
		/// </summary>
		public DataSet dsOutputDetail = null;//关闭界面后的DataSet　
		public String changeNo = string.Empty;//提货券号
		/// <summary>
		/// Taken from flotPrice of the chosen scheme row; reset to 0 whenever the text changes.
		/// </summary>
		public decimal changeNoPrice;
		public String changeNoItemID = String.Empty;//提货券对应商品ID
		
		/// <summary>
		/// Voucher date sent with the online scheme query.
		/// </summary>
		private System.DateTime vouchDate;
		/// <summary>
		/// True only when the online query returned exactly one scheme; callers then confirm
		/// without showing the grid.
		/// </summary>
		private bool isSingle;
		/// <summary>
		/// Grid is single-row, full-row select and read-only for adding, and columns come only from
		/// the designer; the inner text box's TextChanged is hooked so any edit resets the chosen
		/// scheme.
		/// </summary>
		public FrmChangeNoInput()
		{
			InitializeComponent();	
			uDataGridView1.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
			uDataGridView1.SelectionChanged+=new EventHandler(uDataGridView1_SelectionChanged);
			uDataGridView1.CellDoubleClick+=new DataGridViewCellEventHandler(uDataGridView1_CellDoubleClick);

			this.uDataGridView1.MultiSelect = false;
			this.uDataGridView1.AutoGenerateColumns = false;
			this.uDataGridView1.AllowUserToAddRows = false;
			this.txtChangeNo.TextBox.KeyDown += new KeyEventHandler(TextBox_KeyDown);
            this.txtChangeNo.TextBox.TextBox.TextChanged += new EventHandler(TextBox_TextChanged);
		}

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
			System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmChangeNoInput));
			System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
			this.txtChangeNo = new UFIDA.Retail.Components.UTextInfo();
			this.splitContainer1 = new System.Windows.Forms.SplitContainer();
			this.uDataGridView1 = new UFIDA.Retail.Components.UDataGridView();
			this.code = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.名称 = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.label1 = new System.Windows.Forms.Label();
			this.btnQuery = new UFIDA.Retail.Components.UButton();
			this.MainPanel.SuspendLayout();
			this.BottomPanel.SuspendLayout();
			this.splitContainer1.Panel1.SuspendLayout();
			this.splitContainer1.Panel2.SuspendLayout();
			this.splitContainer1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.uDataGridView1)).BeginInit();
			this.SuspendLayout();
			// 
			// MainPanel
			// 
			this.MainPanel.Controls.Add(this.splitContainer1);
			this.MainPanel.Size = new System.Drawing.Size(592, 107);
			// 
			// btnCancel
			// 
			this.btnCancel.Location = new System.Drawing.Point(347, 16);
			this.btnCancel.Text = "取消(&C)";
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// btnOK
			// 
			this.btnOK.Location = new System.Drawing.Point(261, 16);
			this.btnOK.Text = "确定(&O)";
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			// 
			// BottomPanel
			// 
			this.BottomPanel.Controls.Add(this.btnQuery);
			this.BottomPanel.Location = new System.Drawing.Point(0, 135);
			this.BottomPanel.Controls.SetChildIndex(this.btnQuery, 0);
			this.BottomPanel.Controls.SetChildIndex(this.btnOK, 0);
			this.BottomPanel.Controls.SetChildIndex(this.btnCancel, 0);
			// 
			// txtChangeNo
			// 
			this.txtChangeNo.AllowChars = "";
			this.txtChangeNo.AllowSpace = false;
			this.txtChangeNo.AutoCaptionWidth = false;
			this.txtChangeNo.AutoTitleWidth = "False";
			this.txtChangeNo.BackColor = System.Drawing.Color.Transparent;
			this.txtChangeNo.BackText = null;
			this.txtChangeNo.BorderColor = System.Drawing.Color.FromArgb(140, 166, 201);
			this.txtChangeNo.Caption = "提货券号：";
			this.txtChangeNo.CaptionBackColor = System.Drawing.Color.Transparent;
			this.txtChangeNo.CaptionFont = new System.Drawing.Font("宋体", 10.5F);
			this.txtChangeNo.CaptionForeColor = System.Drawing.SystemColors.ControlText;
			this.txtChangeNo.ColSpan = 1;
			this.txtChangeNo.DenyChars = "";
			this.txtChangeNo.EnableControl = "True";
			this.txtChangeNo.Font = new System.Drawing.Font("宋体", 10.5F);
			this.txtChangeNo.GotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
			this.txtChangeNo.InincludedSQL = "";
			this.txtChangeNo.Location = new System.Drawing.Point(54, 32);
			this.txtChangeNo.Name = "txtChangeNo";
			this.txtChangeNo.QueryValue = "";
			this.txtChangeNo.Size = new System.Drawing.Size(477, 35);
			this.txtChangeNo.TabIndex = 0;
			this.txtChangeNo.TextDataType = "text";
			this.txtChangeNo.TextImeMode = "NoControl";
			this.txtChangeNo.TextMaxLen = "256";
			this.txtChangeNo.ToolTips = "提货券：";
			this.txtChangeNo.Validation = false;
			this.txtChangeNo.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.uTextInfo1_KeyPress);
			this.txtChangeNo.KeyDown += new System.Windows.Forms.KeyEventHandler(this.uTextInfo1_KeyDown);
			// 
			// splitContainer1
			// 
			this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.splitContainer1.Location = new System.Drawing.Point(0, 0);
			this.splitContainer1.Name = "splitContainer1";
			this.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
			this.splitContainer1.Panel1.Controls.Add(this.txtChangeNo);
			this.splitContainer1.Panel2.Controls.Add(this.uDataGridView1);
			this.splitContainer1.Panel2.Controls.Add(this.label1);
			this.splitContainer1.Panel2Collapsed = true;
			this.splitContainer1.Size = new System.Drawing.Size(592, 107);
			this.splitContainer1.SplitterDistance = 82;
			this.splitContainer1.TabIndex = 1;
			// 
			// uDataGridView1
			// 
			this.uDataGridView1.AllowUserToOrderColumns = true;
			this.uDataGridView1.AllowUserToResizeRows = false;
			dataGridViewCellStyle1.BackColor = System.Drawing.Color.WhiteSmoke;
			this.uDataGridView1.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
			this.uDataGridView1.BackgroundColor = System.Drawing.Color.White;
			this.uDataGridView1.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.uDataGridView1.ColumnHeaderBackgroudImage = ((System.Drawing.Image)(resources.GetObject("uDataGridView1.ColumnHeaderBackgroudImage")));
			this.uDataGridView1.ColumnHeaderBorderBottomColor = System.Drawing.Color.FromArgb(100, 176, 243);
			this.uDataGridView1.ColumnHeaderBorderRightColor = System.Drawing.Color.FromArgb(148, 183, 241);
			dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
			dataGridViewCellStyle2.BackColor = System.Drawing.Color.White;
			dataGridViewCellStyle2.Font = new System.Drawing.Font("宋体", 9F);
			dataGridViewCellStyle2.ForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
			dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
			this.uDataGridView1.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
			this.uDataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
			this.uDataGridView1.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.code,
            this.名称});
			dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			dataGridViewCellStyle3.BackColor = System.Drawing.Color.White;
			dataGridViewCellStyle3.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
			dataGridViewCellStyle3.ForeColor = System.Drawing.Color.FromArgb(96, 95, 95);
			dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
			dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
			this.uDataGridView1.DefaultCellStyle = dataGridViewCellStyle3;
			this.uDataGridView1.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
			this.uDataGridView1.GridColor = System.Drawing.Color.FromArgb(210, 224, 235);
			this.uDataGridView1.IsShowRowHead = true;
			this.uDataGridView1.Location = new System.Drawing.Point(29, 30);
			this.uDataGridView1.MultiSelect = false;
			this.uDataGridView1.Name = "uDataGridView1";
			this.uDataGridView1.RowCellHighLightBackgroundImage = ((System.Drawing.Image)(resources.GetObject("uDataGridView1.RowCellHighLightBackgroundImage")));
			this.uDataGridView1.RowHeaderBackgroundImage = ((System.Drawing.Image)(resources.GetObject("uDataGridView1.RowHeaderBackgroundImage")));
			this.uDataGridView1.RowHeaderFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
			this.uDataGridView1.RowHeaderForeColor = System.Drawing.Color.White;
			this.uDataGridView1.RowHeaderHighLightBackgroundImage = ((System.Drawing.Image)(resources.GetObject("uDataGridView1.RowHeaderHighLightBackgroundImage")));
			this.uDataGridView1.RowHeadersWidth = 40;
			this.uDataGridView1.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
			this.uDataGridView1.RowTemplate.Height = 23;
			this.uDataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
			this.uDataGridView1.Size = new System.Drawing.Size(540, 191);
			this.uDataGridView1.TabIndex = 1;
			// 
			// code
			// 
			this.code.DataPropertyName = "fchrGroupCode";
			this.code.HeaderText = "提货券方案编码";
			this.code.Name = "code";
			this.code.ReadOnly = true;
			this.code.Width = 245;
			// 
			// 名称
			// 
			this.名称.DataPropertyName = "fchrGroupName";
			this.名称.HeaderText = "提货券方案名称";
			this.名称.Name = "名称";
			this.名称.ReadOnly = true;
			this.名称.Width = 245;
			// 
			// label1
			// 
			this.label1.BackColor = System.Drawing.Color.Transparent;
			this.label1.ForeColor = System.Drawing.Color.Red;
			this.label1.Location = new System.Drawing.Point(29, 11);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(119, 12);
			this.label1.TabIndex = 1;
			this.label1.Text = "*  请选择提货券方案";
			// 
			// btnQuery
			// 
			this.btnQuery.AutoSizeWithBackgroudImage = false;
			this.btnQuery.BackgroundImage = global::UFIDA.Retail.RetailReceipt.Properties.Resources.formBtn;
			this.btnQuery.BorderColor = System.Drawing.SystemColors.ControlText;
			this.btnQuery.BorderSize = 1F;
			this.btnQuery.DialogResult = System.Windows.Forms.DialogResult.None;
			this.btnQuery.DisableBackColor = System.Drawing.SystemColors.Control;
			this.btnQuery.DisableBorderColor = System.Drawing.SystemColors.Control;
			this.btnQuery.DisabledBackgroundImage = null;
			this.btnQuery.DisabledForeColor = System.Drawing.Color.FromArgb(173, 173, 173);
			this.btnQuery.DisableForeColor = System.Drawing.SystemColors.ControlText;
			this.btnQuery.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
			this.btnQuery.ForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			this.btnQuery.GroupName = "";
			this.btnQuery.HightLightBackColor = System.Drawing.SystemColors.Control;
			this.btnQuery.HightLightBackgroundImage = null;
			this.btnQuery.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
			this.btnQuery.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
			this.btnQuery.HightLightForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			this.btnQuery.Image = null;
			this.btnQuery.IsHightLight = false;
			this.btnQuery.IsLinearGradientBack = false;
			this.btnQuery.IsRoundCorner = false;
			this.btnQuery.LinearGradientFrontColor = System.Drawing.Color.White;
			this.btnQuery.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			this.btnQuery.LinearGradientScale = 1F;
			this.btnQuery.Location = new System.Drawing.Point(175, 16);
			this.btnQuery.MouseDownBackColor = System.Drawing.SystemColors.Control;
			this.btnQuery.MouseDownBackgroundImage = global::UFIDA.Retail.RetailReceipt.Properties.Resources.formBtn_a;
			this.btnQuery.MouseDownBorderColor = System.Drawing.SystemColors.Control;
			this.btnQuery.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
			this.btnQuery.MouseDownForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			this.btnQuery.MouseEnterBackgroundImage = null;
			this.btnQuery.Name = "btnQuery";
			this.btnQuery.Size = new System.Drawing.Size(78, 37);
			this.btnQuery.TabIndex = 3;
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
			// FrmChangeNoInput
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size(600, 206);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Name = "FrmChangeNoInput";
			this.Text = "提货券";
			this.MainPanel.ResumeLayout(false);
			this.BottomPanel.ResumeLayout(false);
			this.splitContainer1.Panel1.ResumeLayout(false);
			this.splitContainer1.Panel2.ResumeLayout(false);
			this.splitContainer1.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.uDataGridView1)).EndInit();
			this.ResumeLayout(false);
		}

		#endregion

        /// <summary>
        /// Clears every value a previous query set, so a changed voucher number cannot be confirmed
        /// with another voucher's scheme, price or item.
        /// </summary>
        void TextBox_TextChanged(object sender, EventArgs e)
        {
            groupID = String.Empty;
            isSingle = false;//防止查询在一方案后存在的问题...
            changeNo = string.Empty;
            changeNoPrice = 0;
            changeNoItemID = String.Empty;
        }

		/// <summary>
		/// Selection has already filled groupID and the price, so a double-click just confirms that
		/// row.
		/// </summary>
		void uDataGridView1_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
		{
            btnOK.PerformClick();
		}

		private void TextBox_KeyDown(object sender, KeyEventArgs e)
		{
			if (e.KeyCode == Keys.Return)
			{
				this.btnQuery_Click(sender, null);
			}
		}

		/// <summary>
		/// Up and Down move the grid selection while focus stays in the text box, and are swallowed
		/// even when the grid is hidden.
		/// </summary>
		protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
		{
			if (keyData == Keys.Up)
			{
                if (this.uDataGridView1.Visible && uDataGridView1.SelectedRows.Count > 0)
                {
                    int iSelrow = uDataGridView1.SelectedRows[0].Index;
                    // Stops at the first row instead of wrapping.
                    if (iSelrow - 1 >= 0)//上移光标
                    {
                        this.uDataGridView1.CurrentCell = this.uDataGridView1[0, iSelrow - 1];
                    }
                }
				return true;
			}
			if (keyData == Keys.Down)
			{
                if (this.uDataGridView1.Visible && uDataGridView1.SelectedRows.Count > 0)
                {
                    int iSelrow = uDataGridView1.SelectedRows[0].Index;
                    DataTable source = uDataGridView1.DataSource as DataTable;
                    // Stops at the last row; e.g. with 3 rows, Down on index 2 does nothing.
                    if (iSelrow + 1 <= source.Rows.Count-1)//下移光标
                    {
                        this.uDataGridView1.CurrentCell = this.uDataGridView1[0, iSelrow + 1];
                    }
                }
				return true;
			}
			// Enter is two-stage: with no scheme chosen it queries, otherwise it confirms; e.g.
			// several schemes, first Enter shows the grid, second Enter takes the highlighted row.
			// Empty text ignores Enter.
			if (keyData == Keys.Return)
			{
                if (this.txtChangeNo.TextBox.Text.Length > 0)
                {
                    if (string.IsNullOrEmpty(groupID))//回车先查询
                    {
                        this.btnQuery.PerformClick();
                    }
                    else//再确认
                    {
                        this.btnOK.PerformClick();
                    }                    
                }

				return true;
			}
			return base.ProcessCmdKey(ref msg, keyData);
		}

        /// <summary>
        /// Copies the scheme id, price and gift item from the bound table row at the same index as
        /// the selected grid row.
        /// </summary>
        private void uDataGridView1_SelectionChanged(object sender, EventArgs e)
        {
            DataTable source = uDataGridView1.DataSource as DataTable;
            if(uDataGridView1.SelectedRows.Count>0)
            {
                int index = uDataGridView1.SelectedRows[0].Index;
                if (index >= 0)
                {
                    DataRow tempRow = source.Rows[index];
                    groupID = Tools.GetStringColumnValue(tempRow["fchrGroupID"]);
                    changeNoPrice =decimal.Parse(Tools.GetStringColumnValue(tempRow["flotPrice"]));
                    this.changeNoItemID = Tools.GetStringColumnValue(tempRow["fchrItemID"]);
                }
            }
        }

        /// <summary>
        /// Date feeds the online query; the detail table feeds the duplicate check.
        /// </summary>
        public FrmChangeNoInput(System.DateTime fdtmDate, DataTable deDetail)
            : this()
        {
            vouchDate = fdtmDate;
            dtRetailDetail = deDetail;
        }

        private void uTextInfo1_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            if (e.KeyCode == System.Windows.Forms.Keys.Return)
            {
                this.btnQuery_Click(sender, null);
                if (isSingle)
                {
                    btnOK_Click(sender, null);
                }
            }
        }
        private void uTextInfo1_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
        {
            // Spaces are dropped as they are typed.
            if (e.KeyChar.ToString() == " ") e.Handled = true;//不允许输入空格
        }

		//查询以后按确定返回DataSet 给开单界面
		private void btnOK_Click(object sender, EventArgs e)
		{
			string strSQL = string.Empty;

			// Guards run in order: a scheme must be chosen, then it must name a gift item, then
			// its items must be local.
			if (string.IsNullOrEmpty(groupID))
			{
				RetailMessageBox.ShowWarning("请先查询提货券号！");
				return;
			}

			if (string.IsNullOrEmpty(changeNoItemID))
			{
				RetailMessageBox.ShowWarning("请在管理端系统中设置提货券号对应的礼券商品！");
				return;
			}
			// Two result sets in one batch: all items of the scheme, and those of them missing
			// from the item table. Quotes are doubled so the id stays one SQL literal.
			strSQL = String.Format("select fchrItemID from ChangeGroupSub where  fchrGroupID='{0}';"
				+ "select fchrItemID from ChangeGroupSub where  fchrGroupID='{0}' and fchrItemID not in (select fchrItemID from item)",groupID.Replace("'", "''"));

			DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSQL);

			// No rows means the scheme's item list is not present locally.
			if (ds.Tables[0].Rows.Count == 0)
			{
				RetailMessageBox.ShowWarning("请先下载提货方案！");
				return;
			}

			if (ds.Tables[1].Rows.Count > 0)
			{
				RetailMessageBox.ShowWarning("该提货方案中的商品有部分在商品档案不存在！");
				return;
			}

			//将提货券方案中的商品下载到零售。
			string fchrChangeNo = changeNo;
			// Joins scheme items to their item records, skips rows with fbitNoUsed set, and stamps
			// every row with the voucher number in fchrChangeNo, the column BarCodeQuery searches
			// in dtRetailDetail.
			strSQL = string.Format(@"
                    SELECT Item.fchritemid AS 存货id,fchrbarcode AS 条码,fbitfree1 AS 启用自由项1,fbitfree2 AS 启用自由项2,fbitfree3 AS 启用自由项3,fbitfree4 AS 启用自由项4,fbitfree5 AS 启用自由项5,fbitfree6 AS 
                    启用自由项6,fbitfree7 AS 启用自由项7,fbitfree8 AS 启用自由项8,fbitfree9 AS 启用自由项9,fbitfree10 AS 启用自由项10,fchritemcode AS 存货编码,fchritemname AS 存货名称,fchrunitname AS 计量单位,fchrlevel AS 
                    药品等级,fchrproducingarea AS 产地,fbitotc AS 是否非处方药,fintSerialNoLen AS 序列号长度,fbitbatch AS 是否批次管理,fbitvalidday AS 是否有效期管理,flotquoteprice AS 零售价,fbitserialno AS 
                    是否序列号管理,fbitdiscount AS 是否适用折扣卡,fintvaliddays AS 有效天数,fchritemcode AS fchritemcode,fchraddcode AS 助记码,flotVipPrice1 AS VIP一级价,flotVipPrice2 AS 
                    VIP二级价,flotVipPrice3 AS VIP三级价,flotVipPrice4 AS VIP四级价,flotVipPrice5 AS VIP五级价,flotVipPrice6 AS 
                    VIP六级价,ISNULL(fbitPriceCanBeModify,0) AS 是否允许开单改价,isnull(fbitVIP,0) AS 是否适用VIP卡,ftinItemModel AS 商品模式,ftinCounterId AS 联营专柜ID,isnull(fbitUse,0) AS 是否被引用,'' AS fchrBackID,fchrSpec 
                    AS 规格型号,
                    (CASE WHEN dbo.Item.fbitOTC = '0' THEN '否' ELSE '是' END) AS 是否OTC,
                    fchrItemType AS 商品类别编码,fchrQuarter AS 季节,fchrYear AS 年份,fbitspecial AS 特价编号,fchrItemCDef1 AS 
                    fchrItemCDef1,fchrItemCDef2 AS fchrItemCDef2,fchrItemCDef3 AS fchrItemCDef3,fchrItemCDef4 AS fchrItemCDef4,fchrItemCDef5 AS fchrItemCDef5,fchrItemCDef6 AS fchrItemCDef6,fchrItemCDef7 AS 
                    fchrItemCDef7,fchrItemCDef8 AS fchrItemCDef8,fchrItemCDef9 AS fchrItemCDef9,fchrItemCDef10 AS fchrItemCDef10,fchrItemCDef11 AS fchrItemCDef11,fchrItemCDef12 AS fchrItemCDef12,fchrItemCDef13 AS 
                    fchrItemCDef13,fchrItemCDef14 AS fchrItemCDef14,CONVERT(VARCHAR(10),fchrItemCDef15,121) AS fchrItemCDef15,CONVERT(VARCHAR(10),fchrItemCDef16,121) AS fchrItemCDef16,fchrItemTypeName AS 
                    fchrItemTypeName,fbitIsGiftToken AS fbitIsGiftToken,fbitIsStoredCard AS fbitIsStoredCard,dbo.f_SetSpecialLevels(fbitspecial) AS 是否特殊商品, 
                    dbo.f_GetOutPosName(dbo.Item.fchrItemID) AS 货位名称, 
                    dbo.f_GetOutPosID(dbo.Item.fchrItemID) AS 货位ID,fintProcess AS fintProcess,'{1}' as fchrChangeNo,flotQuantity
                    FROM ChangeGroupSub 
                    INNER JOIN Item WITH (NOLOCK)  ON ChangeGroupSub.fchrItemID = Item.fchrItemID
                    LEFT OUTER JOIN ItemType WITH (NOLOCK) ON Item.fchrItemTypeID = dbo.ItemType.fchrItemTypeID
                    WHERE fchrGroupID='{0}' AND  (fbitNoUsed=0) --AND ((fbitCanSale=1)) 
                    ORDER BY fchritemcode ", groupID.Replace("'", "''"), fchrChangeNo.Replace("'", "''"));

			dsOutputDetail = new DataSet();
			SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text, strSQL, dsOutputDetail, new string[] { "DTDetail" });

			//零售使用Table列名“DTDetail”
			dsOutputDetail.Tables[0].TableName = "DTDetail";

			// OK tells the caller to read dsOutputDetail and the changeNo fields.
			this.DialogResult = DialogResult.OK;
			this.Close();

		}

		//查询提货券 DataSet 给开单界面
		public bool BarCodeQuery(string fchrChangeNo)
		{
			#region 变量声明

			string strSql = null;
			string strError = string.Empty;
			DataTable dtGroup = null;

			#endregion

			try
			{
				#region 根据提货券号获取提货券方案

				// Only an exactly empty number is refused; btnQuery_Click trims before calling.
				// Returns false on every refusal or error.
				if (fchrChangeNo == string.Empty)
				{
					RetailMessageBox.ShowWarning("请输入提货券号！");
					return false;
				}

				if (this.dtRetailDetail != null && this.dtRetailDetail.Rows.Count > 0)
				{
					// Quotes are doubled inside the filter literal so a number containing an
					// apostrophe still compares correctly.
					DataRow[] drs = this.dtRetailDetail.Select("fchrChangeNo='" + fchrChangeNo.Replace("'", "''") + "'");
					if (drs != null && drs.Length > 0)
					{
						RetailMessageBox.ShowWarning(string.Format("无法重复添加同一个提货券号{0}！", fchrChangeNo));
                        return false;
					}
				}
				// Stored before the server call, so it is kept even if the lookup then fails.
				changeNo = fchrChangeNo;
				DataSet ds = ChangeNoOnlineOperator.OnlineQueryGroup(SysPara.GetString("StoreId"), vouchDate, fchrChangeNo, ref strError);

				// The online call reports problems through strError rather than by throwing.
				if (strError != string.Empty)
				{
					RetailMessageBox.ShowWarning(this,strError);
					return false;
				}

				DataTable temptable = ds.Tables[0];

				if (temptable == null || temptable.Rows.Count == 0)
				{
					RetailMessageBox.ShowWarning(this, "零售管理端服务器中查询不到对应的提货方案！");
                    return false;
				}

				//根据服务器端返回值，单个方案直接显示。多个方案显示供选择
				if (temptable.Rows.Count == 1)
				{
					// One scheme is taken directly and isSingle lets the caller confirm without
					// user choice.
					this.groupID = Tools.GetStringColumnValue(temptable.Rows[0]["fchrGroupID"]);
					this.changeNoPrice = Decimal.Parse(Tools.GetStringColumnValue(temptable.Rows[0]["flotPrice"]));
					this.changeNoItemID = Tools.GetStringColumnValue(temptable.Rows[0]["fchrItemID"]);
					isSingle = true;
				}
				else
				{
					string fchrGroupIDList=string.Empty;
					foreach (DataRow item in temptable.Rows)
					{
						// Builds a quoted SQL list; e.g. ids A and B give "'A','B',", and the
						// trailing comma is cut below.
						fchrGroupIDList =fchrGroupIDList +String.Format("'{0}',", Tools.GetStringColumnValue(item["fchrGroupID"]).Replace("'", "''"));
					}
					if (fchrGroupIDList.Length > 0)
					{
						fchrGroupIDList = fchrGroupIDList.Substring(0, fchrGroupIDList.Length - 1);
					}
					
					#region 查找本地环境中是否有下载对应提货券方案

					// Only checks that at least one of the schemes exists locally; the grid still
					// lists the server's rows.
					strSql = string.Format(@"select fchrGroupID,fchrGroupCode,fchrGroupName from ChangeGroup where fchrGroupID in ({0}) order by fchrGroupCode asc",fchrGroupIDList);
					dtGroup = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);

					if (dtGroup == null || dtGroup.Rows.Count == 0)
					{
						RetailMessageBox.ShowWarning(this, "门店系统中查询不到对应的提货方案！");
                        return false;
					}

					#endregion


					// Sorted copy by code, so grid row indexes match the bound table used in
					// SelectionChanged.
					temptable.DefaultView.Sort = "fchrGroupCode asc";
					this.uDataGridView1.DataSource = temptable.DefaultView.ToTable();
					// Setting the current cell selects the first row, which fills groupID and the
					// price through the selection handler.
					this.uDataGridView1.CurrentCell = this.uDataGridView1.Rows[0].Cells[0];
					InitShowList();

				}
				return true;

				#endregion
			}
			catch (Exception ex)
			{
				// Any exception is logged and shown, and the query counts as failed.
				Logger.WriteLine("frmChangeNoInput.BarCodeQuery " + ex.ToString());
				RetailMessageBox.ShowExclamation(ex.Message);
				return false;
			}

		}


		/// <summary>
		/// Enlarges the dialog to 418 high, reveals the grid panel and centres it vertically on the
		/// primary screen; e.g. a 1040-high working area gives a top of 311.
		/// </summary>
		private void InitShowList()
		{
			//在查询的时候，显示出界面，并列出提货方案，进行选择。
			base.Size = new System.Drawing.Size(600, 418);
            splitContainer1.Panel2Collapsed = false;
            this.splitContainer1.SplitterDistance = 102;

			//窗口的大小位置要重新定义
			this.Location = new Point(this.Location.X, (System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - 418) / 2);
		}

		private void btnCancel_Click(object sender, EventArgs e)
		{
			// Cancel leaves dsOutputDetail unset for the caller.
			this.DialogResult = DialogResult.Cancel;
			this.Close();
		}

        private void btnQuery_Click(object sender, EventArgs e)//查询按扭的功能已重写
        {
            // Reset first so a previous single-scheme result cannot skip the grid on this query.
            isSingle = false;//会导致"定位条码不在方案中重新查询"单一方案查询到多个的情况无法再次弹出选择框
            // Reuses the text-change reset to drop the earlier scheme, price and item before
            // querying the trimmed number.
            TextBox_TextChanged(null, null);//将该方法改为提货券查询框改变时触发的方法，并修改扫描到其他单号，重新查询时，原有default值导致无法选择方案的问题
            this.BarCodeQuery(this.txtChangeNo.Text.Trim());
            if (isSingle)
            {
                // Single scheme: add it immediately without waiting for OK.
                btnOK_Click(sender, null);//当一个方案时，查询后直接添加
            }
        }

	}
}
