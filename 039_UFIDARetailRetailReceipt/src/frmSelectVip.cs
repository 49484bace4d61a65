/*
 * Shows a dialog that lists VIP member rows from a DataTable the caller passes in, and returns the
 * chosen member's details. The constructor clears or decrypts the phone columns first. InitGrid
 * then builds nine read-only columns and replaces dtSource with a copy sorted newest application
 * first, so grid row indexes match dtSource.Rows. SetReturnValue checks the current row against
 * the bill date and copies its values into the fields that the public properties return;
 * btnOK_Click and NeedShow both call it. In touch-panel mode, Shown registers the form with the
 * on-screen keyboard and FormClosing removes it.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Utility;
using UFIDA.Retail.TouchKeys;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// Summary description for frmSelectVip.
    /// </summary>
    public class frmSelectVip : UFormBase
	{
        private DataGrid dataGrid;
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label label1;
        private UFIDA.Retail.Components.UButton btnOK1;
        private UFIDA.Retail.Components.UButton btnCancel1;

		/// <summary>
		/// The caller's table and the date of the bill are kept. The bill date is later compared
		/// with each member's end and stop dates in SetReturnValue.
		/// </summary>
		public frmSelectVip(DataTable table, DateTime billDate)
        {
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
            // Runs right after InitializeComponent, so the resource texts replace the button and
            // title texts set by the designer.
            ApplyUIText();
            this.dtSource = table;
			this.billDate = billDate;
			// When the VIPInfoOnlyDigStore parameter is on, rows whose fbitOneStore is '否' lose
			// both phone values. Those rows then skip decryption below and show blank cells
			// because NullText is "".
			if(Tools.GetBoolSysPara("VIPInfoOnlyDigStore"))
				foreach(DataRow dr in dtSource.Select("fbitOneStore='否'"))
				{
					dr["fnarmobilephone"]=DBNull.Value;
					dr["fnarphone"]=DBNull.Value;
				}
			// Phone values are decrypted in place in the rows of the passed table. This must
			// happen before InitGrid, because InitGrid copies the table and the copy would
			// otherwise hold the encrypted text.
			foreach(DataRow dr in dtSource.Rows)
			{
				if(dr["fnarmobilephone"]!=System.DBNull.Value)
				{
					dr["fnarmobilephone"] = DESCryptoServiceHelper.Decrypt(Tools.GetStringColumnValue(dr["fnarmobilephone"]));
				}
				if(dr["fnarphone"]!=System.DBNull.Value)
				{
					dr["fnarphone"] = DESCryptoServiceHelper.Decrypt(Tools.GetStringColumnValue(dr["fnarphone"]));
				}
			}
			// Builds the grid after decryption. It also swaps dtSource for a sorted copy, so
			// everything after this line sees the copy.
			InitGrid();
			RetailTools.SetBtnStyle(ref btnOK1, "", "formBtn.png", "formBtn_a.png", Color.FromArgb(33,108,175));
			btnOK1.BackgroundImageLayout = ImageLayout.Stretch;
			btnOK1.BackColor =Color.Transparent;
			RetailTools.SetBtnStyle(ref btnCancel1, "", "formBtn.png", "formBtn_a.png", Color.FromArgb(33,108,175));
			btnCancel1.BackgroundImageLayout = ImageLayout.Stretch;
			btnCancel1.BackColor =Color.Transparent;
		}

		// 初始化数据源     
		private void InitSource()
		{
			if(dtSource==null)
			return;
        }

		/// <summary>
		/// 根据传入的数字生成小数位精度信息字符串
		/// </summary>
		/// <param name="decimalDigits">小数位精度</param>
		/// <returns>积分小数位精度字符串</returns>
		private string DecimalToFormat(string decimalDigits)
		{
			// A null or empty digit count gives a format with no decimals, "#0".
			if(decimalDigits==null || decimalDigits=="")
			{				
				return "#0";
			}
			string FormatStr="#0.";
			// Convert.ToInt32 throws on non-numeric text. A value of 0 or less leaves the loop
			// unused and returns "#0.". For example, "3" appends three zeros and gives "#0.000".
			int val=Convert.ToInt32(decimalDigits);
			for(int i=0;i<val;i++)
			{
				FormatStr+="0";
			}
			return FormatStr;
		}

        /// <summary>
        /// 初始化表格
        /// </summary>
        private void InitGrid()
        {
            // The grid width is split evenly over the nine columns added below. For example, a
            // width of 786 with a row header width of 35 gives (786 - 35 - 2) / 9 = 83 pixels per
            // column.
            int iWidth = (dataGrid.Width - dataGrid.RowHeaderWidth - 2) / 9;
            DataGridTextBoxColumn dataGridTextColumn = new DataGridTextBoxColumn();

            DataGridTableStyle tableStyle = new DataGridTableStyle();
            // The mapping name stays empty until the data source is bound, and is then set to the
            // table's name at the end of this method.
            tableStyle.MappingName = "";
            tableStyle.AllowSorting = false;

            //申请日期
            dataGridTextColumn.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0257;
            dataGridTextColumn.Format = "yyyy-MM-dd";
            dataGridTextColumn.MappingName = "fdtmApplyTime";
            dataGridTextColumn.NullText = "";
            dataGridTextColumn.Width = iWidth;
            tableStyle.GridColumnStyles.Add(dataGridTextColumn);
            //会员姓名
            dataGridTextColumn = new DataGridTextBoxColumn();
            dataGridTextColumn.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0259;
            dataGridTextColumn.NullText = "";
            dataGridTextColumn.MappingName = "fnarconsumername";
            dataGridTextColumn.Width = iWidth;
            tableStyle.GridColumnStyles.Add(dataGridTextColumn);
            //会员编码
            dataGridTextColumn = new DataGridTextBoxColumn();
            dataGridTextColumn.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0284;
            dataGridTextColumn.NullText = "";
            dataGridTextColumn.MappingName = "fchrVipCode";
            dataGridTextColumn.Width = iWidth;
            tableStyle.GridColumnStyles.Add(dataGridTextColumn);
            //手机
            dataGridTextColumn = new DataGridTextBoxColumn();
            dataGridTextColumn.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0267;
            dataGridTextColumn.NullText = "";
            dataGridTextColumn.MappingName = "fnarmobilephone";
            dataGridTextColumn.Width = iWidth;
            tableStyle.GridColumnStyles.Add(dataGridTextColumn);
            //联系电话
            dataGridTextColumn = new DataGridTextBoxColumn();
            dataGridTextColumn.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0266;
            dataGridTextColumn.NullText = "";
            dataGridTextColumn.MappingName = "fnarphone";
            dataGridTextColumn.Width = iWidth;
            tableStyle.GridColumnStyles.Add(dataGridTextColumn);
            //使用期限
            dataGridTextColumn = new DataGridTextBoxColumn();
            dataGridTextColumn.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0285;
            dataGridTextColumn.NullText = "";
            dataGridTextColumn.Format = "yyyy-MM-dd";
            dataGridTextColumn.MappingName = "fdtmEnd";
            dataGridTextColumn.Width = iWidth;
            tableStyle.GridColumnStyles.Add(dataGridTextColumn);
            //停用日期
            dataGridTextColumn = new DataGridTextBoxColumn();
            dataGridTextColumn.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0286;
            dataGridTextColumn.NullText = "";
            dataGridTextColumn.Format = "yyyy-MM-dd";
            dataGridTextColumn.MappingName = "fdtmStop";
            dataGridTextColumn.Width = iWidth;
            tableStyle.GridColumnStyles.Add(dataGridTextColumn);
            //积累余额
            dataGridTextColumn = new DataGridTextBoxColumn();
            dataGridTextColumn.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0382;
            dataGridTextColumn.NullText = "";
			// The point balance shows as many decimals as the VIPPointDecimalDigits parameter.
			// SetReturnValue rounds Point to that same count.
			dataGridTextColumn.Format = DecimalToFormat(Tools.GetIntSysPara("VIPPointDecimalDigits").ToString());
            dataGridTextColumn.MappingName = "flotPointBalance";
            dataGridTextColumn.Width = iWidth;
            tableStyle.GridColumnStyles.Add(dataGridTextColumn);
            //是否一店通用
            dataGridTextColumn = new DataGridTextBoxColumn();
            dataGridTextColumn.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0287;
            dataGridTextColumn.NullText = "";
            dataGridTextColumn.MappingName = "fbitOneStore";
            dataGridTextColumn.Width = iWidth;
            tableStyle.GridColumnStyles.Add(dataGridTextColumn);

            dataGrid.TableStyles.Add(tableStyle);

            // Sorting the view and copying it with ToTable gives a table whose Rows order matches
            // the grid's rows. SetReturnValue and NeedShow index dtSource.Rows by grid row number
            // and rely on this.
            dtSource.DefaultView.Sort = "fdtmApplyTime DESC";
            dtSource = dtSource.DefaultView.ToTable();

            this.dataGrid.DataSource = dtSource;
			if(dtSource!=null)
				this.dataGrid.TableStyles[0].MappingName=dtSource.TableName;
        }
        #region Windows 窗体设计器生成的代码
        /// <summary>
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.label1 = new System.Windows.Forms.Label();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.dataGrid = new System.Windows.Forms.DataGrid();
            this.btnCancel1 = new UFIDA.Retail.Components.UButton();
            this.btnOK1 = new UFIDA.Retail.Components.UButton();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGrid)).BeginInit();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.label1);
            this.MainPanel.Controls.Add(this.dataGrid);
            this.MainPanel.Size = new System.Drawing.Size(786, 275);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(732, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.btnCancel.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnCancel.Location = new System.Drawing.Point(401, 314);
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnCancel.Visible = false;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.btnOK.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnOK.Location = new System.Drawing.Point(314, 314);
            this.btnOK.Text = "确认(&O)";
            this.btnOK.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnOK.Visible = false;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Controls.Add(this.btnOK1);
            this.BottomPanel.Controls.Add(this.btnCancel1);
            this.BottomPanel.Size = new System.Drawing.Size(794, 57);
            // 
            // label1
            // 
            this.label1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.label1.Location = new System.Drawing.Point(0, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(797, 2);
            this.label1.TabIndex = 14;
            // 
            // dataGrid
            // 
            this.dataGrid.BackgroundColor = System.Drawing.Color.White;
            this.dataGrid.CaptionVisible = false;
            this.dataGrid.DataMember = "";
            this.dataGrid.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dataGrid.HeaderForeColor = System.Drawing.SystemColors.ControlText;
            this.dataGrid.Location = new System.Drawing.Point(0, 0);
            this.dataGrid.Name = "dataGrid";
            this.dataGrid.ReadOnly = true;
            this.dataGrid.RowHeadersVisible = false;
            this.dataGrid.Size = new System.Drawing.Size(786, 275);
            this.dataGrid.TabIndex = 0;
            this.dataGrid.KeyDown += new System.Windows.Forms.KeyEventHandler(this.dataGrid_KeyDown);
            // 
            // btnCancel1
            // 
            this.btnCancel1.AutoSizeWithBackgroudImage = false;
            this.btnCancel1.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel1.BorderSize = ((float)(1));
            this.btnCancel1.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnCancel1.DisabledBackgroundImage = null;
            this.btnCancel1.DisabledForeColor = System.Drawing.Color.FromArgb(((System.Byte)(173)), ((System.Byte)(173)), ((System.Byte)(173)));
            this.btnCancel1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnCancel1.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(33)), ((System.Byte)(108)), ((System.Byte)(175)));
            this.btnCancel1.GroupName = "";
            this.btnCancel1.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnCancel1.HightLightBackgroundImage = null;
            this.btnCancel1.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel1.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnCancel1.HightLightForeColor = System.Drawing.Color.FromArgb(((System.Byte)(33)), ((System.Byte)(108)), ((System.Byte)(175)));
            this.btnCancel1.Image = null;
            this.btnCancel1.IsHightLight = false;
            this.btnCancel1.IsLinearGradientBack = false;
            this.btnCancel1.IsRoundCorner = false;
            this.btnCancel1.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnCancel1.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnCancel1.LinearGradientScale = 1F;
            this.btnCancel1.Location = new System.Drawing.Point(420, 13);
            this.btnCancel1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnCancel1.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnCancel1.MouseDownBackgroundImage = null;
            this.btnCancel1.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnCancel1.MouseDownForeColor = System.Drawing.Color.FromArgb(((System.Byte)(33)), ((System.Byte)(108)), ((System.Byte)(175)));
            this.btnCancel1.MouseEnterBackgroundImage = null;
            this.btnCancel1.Name = "btnCancel1";
            this.btnCancel1.Size = new System.Drawing.Size(80, 39);
            this.btnCancel1.TabIndex = 0;
            this.btnCancel1.Text = "取消(&C)";
            this.btnCancel1.TextImagePadding = 0;
            this.btnCancel1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnCancel1.TextWrap = true;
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
            this.btnOK1.BorderSize = ((float)(1));
            this.btnOK1.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnOK1.DisabledBackgroundImage = null;
            this.btnOK1.DisabledForeColor = System.Drawing.Color.FromArgb(((System.Byte)(173)), ((System.Byte)(173)), ((System.Byte)(173)));
            this.btnOK1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOK1.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(33)), ((System.Byte)(108)), ((System.Byte)(175)));
            this.btnOK1.GroupName = "";
            this.btnOK1.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnOK1.HightLightBackgroundImage = null;
            this.btnOK1.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnOK1.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOK1.HightLightForeColor = System.Drawing.Color.FromArgb(((System.Byte)(33)), ((System.Byte)(108)), ((System.Byte)(175)));
            this.btnOK1.Image = null;
            this.btnOK1.IsHightLight = false;
            this.btnOK1.IsLinearGradientBack = false;
            this.btnOK1.IsRoundCorner = false;
            this.btnOK1.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnOK1.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnOK1.LinearGradientScale = 1F;
            this.btnOK1.Location = new System.Drawing.Point(314, 13);
            this.btnOK1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnOK1.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnOK1.MouseDownBackgroundImage = null;
            this.btnOK1.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOK1.MouseDownForeColor = System.Drawing.Color.FromArgb(((System.Byte)(33)), ((System.Byte)(108)), ((System.Byte)(175)));
            this.btnOK1.MouseEnterBackgroundImage = null;
            this.btnOK1.Name = "btnOK1";
            this.btnOK1.Size = new System.Drawing.Size(80, 39);
            this.btnOK1.TabIndex = 1;
            this.btnOK1.Text = "确定(&O)";
            this.btnOK1.TextImagePadding = 0;
            this.btnOK1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnOK1.TextWrap = true;
            this.btnOK1.Title = "";
            this.btnOK1.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnOK1.ToolTips = "";
            this.btnOK1.VKCode = ((short)(0));
            this.btnOK1.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // frmSelectVip
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(794, 360);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmSelectVip";
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "请选择";
            this.Shown += new System.EventHandler(this.frmSelectVip_Shown);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmSelectVip_FormClosing);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmSelectVip_KeyDown);
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dataGrid)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion

        #region   Implment

		/// <summary>
		/// These fields start empty and are filled only by a successful SetReturnValue. The
		/// read-only properties below return them.
		/// </summary>
		private string strVipConsumerID="";
		private string strVipConsumerName="";
		private string strVipCards="";
		private string strVipCode = "";
		private string strCardTypeID="";
		private string strCardClassName="";
		private System.Windows.Forms.ToolTip toolTip1;
		/// <summary>
		/// Only the Date part is used, in the end-date and stop-date checks.
		/// </summary>
		private DateTime billDate;
		/// <summary>
		/// After construction this refers to the sorted copy made in InitGrid, not to the table the
		/// caller passed in.
		/// </summary>
		public  DataTable dtSource;

		/// <summary>
		/// A caller can set this before NeedShow or before showing the form to preselect a member.
		/// A successful SetReturnValue overwrites it with the selected row's code.
		/// </summary>
		public string VipCode
		{
			get{return strVipCode;}
			set{strVipCode = value;}
		}

		/// <summary>
		/// Stays -1 until SetReturnValue runs. It is set before any validation, so it can hold a
		/// row that was then rejected.
		/// </summary>
		public int iSelectedIndex=-1;

		/// <summary>
		/// 根据已输入的卡号决定是否显示该窗口
		/// </summary>
		/// <returns></returns>
		public bool NeedShow()
		{
			// Compares VipCode with each row's fchrvipcode, ignoring case, so "AB12" matches
			// "ab12". On the first match, that row is selected and its values are read, and the
			// method returns false to say the dialog need not be shown. With no code or no match
			// it returns true.
			if(!string.IsNullOrEmpty(strVipCode))
			{
				for(int i=0;i<dtSource.Rows.Count;i++)
				{
					if(strVipCode.ToLower()==Tools.GetStringColumnValue(dtSource.Rows[i]["fchrvipcode"]).ToLower())
					{
						dataGrid.CurrentRowIndex=i;
						SetReturnValue();
						return false;
					}
				}
			}
			return true;
		}
        /// <summary>
        /// 确认选择
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
			// CurrentRowIndex is -1 when there is no current row, and then the click does nothing.
			if(dataGrid.CurrentRowIndex!=-1)
            {
				SetReturnValue();
	            DialogResult = System.Windows.Forms.DialogResult.OK;
			}
        }

        /// <summary>
        /// 读取当前选中的会员信息
        /// </summary>
        /// <returns></returns>
		private bool SetReturnValue()
		{
			iSelectedIndex = this.dataGrid.CurrentRowIndex;
			// Rows are checked in order: the fbitNoUsed flag (message VIP0027), then the end date
			// (VIP0028), then the stop date (VIP0027). The first failure shows its message and
			// returns false without changing the output fields.
			bool noUsed = Tools.GetBoolColumnValue(this.dtSource.Rows[this.dataGrid.CurrentRowIndex]["fbitNoUsed"]);
			DateTime dtEnd = DateTime.MinValue,dtStop=DateTime.MaxValue;
            if (noUsed)
            {
                ItemData.MessageBox("VIP折扣", "VIP0027");                
                return false;
            }
			if(Tools.GetStringColumnValue(this.dtSource.Rows[this.dataGrid.CurrentRowIndex]["fdtmEnd"]).Length>0)
			{
				// If TryParse fails, dtEnd is set to DateTime.MinValue. That is earlier than any
				// bill date, so an end date that cannot be parsed rejects the row.
				DateTime.TryParse(Tools.GetStringColumnValue(this.dtSource.Rows[this.dataGrid.CurrentRowIndex]["fdtmEnd"]),out dtEnd);
				if(dtEnd.Date<this.billDate.Date)
                {
                    ItemData.MessageBox("VIP折扣", "VIP0028");
                    return false;
                }
			}
			if(Tools.GetStringColumnValue(this.dtSource.Rows[this.dataGrid.CurrentRowIndex]["fdtmStop"]).Length>0)
			{
				// If TryParse fails, dtStop is set to DateTime.MinValue, which is never on or
				// after the bill date, so this check passes.
				DateTime.TryParse(Tools.GetStringColumnValue(this.dtSource.Rows[this.dataGrid.CurrentRowIndex]["fdtmStop"]),out dtStop);
				if(dtStop.Date>=this.billDate.Date)
                {
                    ItemData.MessageBox("VIP折扣", "VIP0027");
                    return false;
                }
			}

			// All outputs are read from the same row, indexed by the grid's current row, which
			// lines up with dtSource because of the sort-and-copy in InitGrid.
			strVipConsumerID = Tools.GetStringColumnValue(this.dtSource.Rows[this.dataGrid.CurrentRowIndex]["fchrvipconsumerid"]);
			strVipConsumerName = Tools.GetStringColumnValue(this.dtSource.Rows[this.dataGrid.CurrentRowIndex]["fnarconsumername"]);
			strVipCards = Tools.GetStringColumnValue(this.dtSource.Rows[this.dataGrid.CurrentRowIndex]["fchrvipcards"]);
			strVipCode = Tools.GetStringColumnValue(this.dtSource.Rows[this.dataGrid.CurrentRowIndex]["fchrvipcode"]);
			strCardTypeID = Tools.GetStringColumnValue(this.dtSource.Rows[this.dataGrid.CurrentRowIndex]["fchrVIPCardTypeID"]);
			strCardClassName = Tools.GetStringColumnValue(this.dtSource.Rows[this.dataGrid.CurrentRowIndex]["fchrVIPCardClassName"]);
			// Rounded to VIPPointDecimalDigits places. For example, a balance of 12.3456 with 2
			// digits gives 12.35.
			point = Math.Round(Tools.GetDblColumnValue(this.dtSource.Rows[this.dataGrid.CurrentRowIndex]["flotPointBalance"]),Tools.GetIntSysPara("VIPPointDecimalDigits"));
			// The fintCard column is read as a boolean and exposed through NeedCard.
			needCard=Tools.GetBoolColumnValue(this.dtSource.Rows[this.dataGrid.CurrentRowIndex]["fintCard"]);
			return true;
		}

		public string VipConsumerName
		{
			get{return strVipConsumerName;}
		}
		
		public string VipConsumerID
		{
			get{return strVipConsumerID;}
		}

		public string VipCards
		{
			get{return strVipCards;}
		}

		public string CardTypeID
		{
			get{return strCardTypeID;}
		}
		
		public string CardClassName
		{
			get{return strCardClassName;}
		}
		
		private double point = 0.00;
		public double Point
		{
			get{return point;}
		}
		private bool needCard=false;
		public bool NeedCard
		{
			get{return this.needCard;}
		}

        /// <summary>
        /// Closes the dialog with Cancel, leaving the output fields as they were.
        /// </summary>
        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            DialogResult = System.Windows.Forms.DialogResult.Cancel;
        }

        /// <summary>
        /// 设置默认选中项
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmSelectVip_Shown(object sender, System.EventArgs e)
        {
            // Focuses the grid so the keyboard works in the list at once.
            this.dataGrid.Focus();

			// Preselects the row whose code matches VipCode, ignoring case, but does not validate
			// it or fill the output fields. That happens only through OK.
			if(!string.IsNullOrEmpty(strVipCode))
			{
				for(int i=0;i<dtSource.Rows.Count;i++)
				{
					if(strVipCode.ToLower()==Tools.GetStringColumnValue(dtSource.Rows[i]["fchrvipcode"]).ToLower())
					{
						dataGrid.CurrentRowIndex=i;
						break;
					}
				}
			}
			// In touch-panel mode, opens the on-screen keyboard in English input mode at the
			// form's left edge, just below its bottom edge. The form's handle is then registered,
			// and FormClosing removes it again.
			if(SysPara.GetBoolean("IsTouchPanel"))
			{
				Point ptName = new Point();
                ptName = this.Location;
				KeyboardControl.OpenKeyboard(ptName.X, this.Location.Y + this.Height, true, InputMode.English, SysPara.GetBoolean("IspopVirtkeyboard"));
				KeyboardControl.AddParentHandle(this.Handle);
			}
        }

        /// <summary>
        /// 在列表中使用回车键退出
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void dataGrid_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            if (e.KeyCode == System.Windows.Forms.Keys.Enter)
            {
                this.btnOK.PerformClick();
            }
        }

        /// <summary>
        /// 设置退出方式
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmSelectVip_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            if (e.KeyCode == System.Windows.Forms.Keys.Enter)
            {
                this.btnOK.PerformClick();
            }
        }

        /// <summary>
        /// 设置键盘响应事件
        /// </summary>
        /// <param name="msg"></param>
        /// <param name="keyData"></param>
        /// <returns></returns>
        protected override bool ProcessCmdKey(ref System.Windows.Forms.Message msg, System.Windows.Forms.Keys keyData)
        {
            // Enter is handled here, before the focused control processes it. Returning true marks
            // the key as consumed.
            if (keyData == System.Windows.Forms.Keys.Enter)
            {
                this.btnOK.PerformClick();
                return true;
            }
            // All other keys go through normal command-key processing.
            return base.ProcessCmdKey(ref msg, keyData);
        }

        //@改为国际化资源文件格式,2004/11/3
        private void ApplyUIText()
        {
            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmSelectVip_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmSelectVip_btnOK_Text;
            this.btnCancel1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmSelectVip_btnCancel1_Text;
            this.btnOK1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmSelectVip_btnOK1_Text;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmSelectVip_Text;
        }

        private void frmSelectVip_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
		{
			// Removes the handle registered in frmSelectVip_Shown. It uses the same IsTouchPanel
			// check so that only a registered handle is removed.
			if(SysPara.GetBoolean("IsTouchPanel"))
			{
				KeyboardControl.RemoveParentHandle(this.Handle);
			}
		}
        #endregion
    }
}
