/*
 * Hosts a member's purchase history in a grid with a date range and an item picker above it.
 * InitGrid builds the grid columns once from the XML layout and loads the last year of records.
 * The Query button later reloads the grid through SetData for the chosen days. GetVipList either
 * calls the local stored procedure only or, when online viewing is on, combines remote detail with
 * local vouchers. Both paths need VipConsumerID and PresellBillID set first, and after a first
 * load it moves the date pickers to the newest record's date.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using UFIDA.Retail.Business;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using System.Xml;
using System.Text;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.RetailReceipt {
	public class UControlVIPConsumeList : UserControl {
		#region variant
		/// <summary>
		/// Raised by picClose_Click just before the control hides itself, so the host can react to
		/// the close.
		/// </summary>
		public event CustomEventHandler DisplayEvent;

		/// <summary>
		/// 会员消费实体编码
		/// </summary>
		private string strVipConsumerID;
		/// <summary>
		/// 会员消费实体编码
		/// </summary>
		public string VipConsumerID {
			get { return strVipConsumerID; }
			set { strVipConsumerID = value; }
		}
		private string _vipCode;
		private string presellBillID = "";

		private System.ComponentModel.IContainer components;
		private UButton btnQuery;
		private System.Windows.Forms.DateTimePicker dtpEnd;
		private System.Windows.Forms.DateTimePicker dtpStart;
		private System.Windows.Forms.Label lblTime;
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.ToolTip toolTip1;
		public UControlDataGrid dgvConsumeList;
		private URefControl refControl;
		private System.Windows.Forms.Panel panel2;
		private System.Windows.Forms.Panel panel3;

		#endregion

		#region IRetailReceipt 成员

		/// <summary>
		/// ApplyUIText must run after InitializeComponent, because it overwrites the designer's
		/// placeholder captions with resource strings.
		/// </summary>
		public UControlVIPConsumeList() {
			InitializeComponent();
			ApplyUIText();
			this.refControl.TextBox.GotFocusBorderColor = Color.FromArgb(255, 144, 0);
		}

		private int gridWidth;
		public int GridWidth {
			set {
				this.gridWidth = value;
			}
		}

		//初始化列
		/// <summary>
		/// 初始化GRID
		/// </summary>
		/// <param name="doc"></param>
		public void InitGrid(XmlDocument doc) {
			XmlNodeList nodeList = doc.SelectNodes("/Root/VipConsumer/ConsumerList/Column");

			XmlNode node = doc.SelectSingleNode("/Root/开单实体区/SingleItem");

			int intOriginalWidth = 0;
			int intColumnCount = 0;

			// The item picker is set up here on every call, before the data query, because
			// GetVipList reads its selected codes and names.
			refControl.TempalteID = "Ref_Item";
			refControl.MultiSelect = 1;
			refControl.SelectedPanelVisible = true;
			refControl.SelectFormHeight = 600;
			refControl.SelectFormWidth = 700;
			refControl.AllowExclude = true;

			// 初始化查询时默认查询一年的会员消费记录
			string strStarTime = DateTime.Now.AddYears(-1).ToString("yyyy-MM-dd") + " 0:00:00.000";
			string strEndTime = System.DateTime.Now.ToString("yyyy-MM-dd") + " 23:59:59.999";

			// Passing true adds @IsTop=1 to the query and moves the date pickers to the newest
			// record, so the first load shows recent consumption.
			DataTable objtDataDisplyTable = GetVipList(strStarTime, strEndTime, true);

			// Columns are built only on the first call; later calls just re-bind the freshly
			// queried data to the existing columns.
			if (dgvConsumeList.Columns.Count > 0) {
				objtDataDisplyTable = DeleteColumn(objtDataDisplyTable);
				dgvConsumeList.DataSource = objtDataDisplyTable;
				dgvConsumeList.Refresh();
				return;
			}

			DataGridViewColumn column = new DataGridViewTextBoxColumn();
			string name = "";
			DataTable objTFree = GetFree();
			foreach (XmlNode item in nodeList) {

				column = new DataGridViewTextBoxColumn();

				// Custom fields (names containing fchrfree) get their header text from the
				// UserDefine table; other columns keep the XML Caption.
				column.HeaderText = GetCaption(objTFree, Tools.GetStringAttribute(item as XmlElement, "Caption"),
					Tools.GetStringAttribute(item as XmlElement, "Name"));
				name = Tools.GetStringAttribute(item as XmlElement, "Name");
				column.DataPropertyName = name;
				// The grid column name is lower-cased so that DeleteColumn, which lower-cases the
				// data column names, can match them.
				column.Name = name.ToLower();
				// Hidden columns are still added, so their data columns survive DeleteColumn, but
				// they get no width or cell style.
				column.Visible = GetColumnIsVisible(item);
				if (column.Visible) {
					column.Width = Tools.GetIntAttribute(item as XmlElement, "Width");
					intColumnCount++;
					intOriginalWidth += column.Width;
					column.DefaultCellStyle = GetDefaultCellStyle(item);
				}
				column.SortMode = DataGridViewColumnSortMode.NotSortable;
				dgvConsumeList.Columns.Add(column);

			}

			//删除不存在的列
			objtDataDisplyTable = DeleteColumn(objtDataDisplyTable);

			this.gridWidth = this.dgvConsumeList.Width;

			// Any positive difference between the row header width and the summed configured
			// widths is spread over the visible columns. For example, a difference of 10 over 3
			// columns adds 3 to each, and the remaining 1 goes to the last column.
			int totalWidthDelta = dgvConsumeList.RowHeadersWidth - intOriginalWidth;
			if (totalWidthDelta > 0 && intColumnCount > 0) {
				int columnWidthDelata = totalWidthDelta / intColumnCount;

				DataGridViewColumn lastColumn = null;

				foreach (DataGridViewColumn dataGridViewColumn in dgvConsumeList.Columns) {
					if (dataGridViewColumn.Visible) {
						dataGridViewColumn.Width += columnWidthDelata;
						totalWidthDelta -= columnWidthDelata;
						lastColumn = dataGridViewColumn;
					}
				}
				lastColumn.Width = lastColumn.Width + totalWidthDelta;
			}
			dgvConsumeList.Refresh();
			// The data is bound after the columns exist, so the grid uses them (matched by
			// DataPropertyName) for the table's fields.
			dgvConsumeList.DataSource = objtDataDisplyTable;

			Color backColor = Color.Gainsboro;
			Color foreColor = Color.Black;
			DataGridViewCellStyle objStyle1 = new DataGridViewCellStyle();
			objStyle1.Alignment = DataGridViewContentAlignment.MiddleCenter;
			objStyle1.Font = new System.Drawing.Font("宋体", 9F, FontStyle.Regular, System.Drawing.GraphicsUnit.Point);
			objStyle1.ForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			objStyle1.BackColor = System.Drawing.Color.White;
			dgvConsumeList.ColumnHeadersDefaultCellStyle.ApplyStyle(objStyle1);

			DataGridViewCellStyle objStyle2 = new DataGridViewCellStyle();
			objStyle2.Font = new System.Drawing.Font("宋体", 10.5F, FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
			objStyle2.ForeColor = System.Drawing.Color.Black;
			objStyle2.BackColor = System.Drawing.Color.White;
			dgvConsumeList.DefaultCellStyle.ApplyStyle(objStyle2);
			dgvConsumeList.RowTemplate.Height = 39;
			dgvConsumeList.ColumnHeadersHeight = 24;

			DataGridViewCellStyle objStyle9 = new DataGridViewCellStyle();
			objStyle9.Font = new System.Drawing.Font("宋体", 10.5F, FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
			objStyle9.ForeColor = foreColor;
			objStyle9.BackColor = backColor;
			dgvConsumeList.AlternatingRowsDefaultCellStyle.ApplyStyle(objStyle9);
			// This replaces the designer's row header width of 40, after the width spread above
			// has already read the old value.
			dgvConsumeList.RowHeadersWidth = 24;
			dgvConsumeList.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
			dgvConsumeList.CellBorderStyle = DataGridViewCellBorderStyle.Single;
			dgvConsumeList.GridColor = Color.FromArgb(210, 224, 235);
			dgvConsumeList.BorderStyle = BorderStyle.None;

			#region 设置背景图
			dgvConsumeList.RowCellHighLightBackgroundImage = this.getImage("tableData_bg_h.png");
			dgvConsumeList.ColumnHeaderBackgroudImage = this.getImage("tableHead_bg.png");
			dgvConsumeList.RowHeaderBackgroundImage = this.getImage("tableNum_bg.png");
			dgvConsumeList.RowHeaderHighLightBackgroundImage = this.getImage("tableNum_bg_h.png");
			dgvConsumeList.RowHeaderFont = new Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
			dgvConsumeList.RowHeaderForeColor = Color.White;
			this.dgvConsumeList.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
			#endregion
		}

		public Image getImage(string ImageName) {
			DirectoryInfo dirctoryInfo = new DirectoryInfo(Application.StartupPath);
			// Images are read from an Images folder beside the startup directory, under its parent
			// directory. new Bitmap throws if the file is absent.
			string path = System.IO.Path.Combine(System.IO.Path.Combine(dirctoryInfo.Parent.FullName, "Images"), ImageName);
			Image objImage = new Bitmap(path);
			return objImage;
		}

		/// <summary>
		/// 从UserDefine表中读取自定义项的中文名
		/// </summary>
		/// <param name="objTFree"></param>
		/// <param name="caption"></param>
		/// <param name="columnName"></param>
		/// <returns></returns>
		private string GetCaption(DataTable objTFree, string caption, string columnName) {
			columnName = columnName.ToLower();
			// If several UserDefine rows match, the last one wins; with no match the XML caption
			// is kept.
			if (!columnName.Contains("fchrfree")) return caption;

			for (int i = 0; i < objTFree.Rows.Count; i++) {
				if (objTFree.Rows[i]["fchrFieldName"].ToString().ToLower().Equals(columnName.ToLower()))
					caption = objTFree.Rows[i]["fchrItemName"].ToString();
			}

			return caption;
		}

		/// <summary>
		/// 从UserDefine表中读取自定义项,用于改变列头中的显示为中文
		/// </summary>
		/// <returns></returns>
		private DataTable GetFree() {
			string sql = @"select fchrFieldName,fchrItemName from UserDefine";
			DataTable objT_Free = new DataTable();
			objT_Free = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sql).Tables[0];
			return objT_Free;
		}

		/// <summary>
		/// 删除表中不存在的列
		/// </summary>
		/// <param name="objTable"></param>
		/// <returns></returns>
		private DataTable DeleteColumn(DataTable objTable) {
			if (objTable == null) return objTable;
			// The loop walks a copy because removing columns from the table it indexes would shift
			// later columns and skip some. Removal happens on the original, which is returned.
			DataTable objT = objTable.Copy();
			string columnName = "";
			for (int i = 0; i < objT.Columns.Count; i++) {
				columnName = objT.Columns[i].ColumnName.ToLower();
				if (!dgvConsumeList.Columns.Contains(columnName)) {
					objTable.Columns.Remove(columnName);
				}
			}
			return objTable;
		}

		/// <summary>
		/// A column is shown only when it has a caption, a non-zero width and IsDisplay true, and
		/// when any Conditions expression evaluates to true.
		/// </summary>
		private bool GetColumnIsVisible(XmlNode node) {
			XmlElement xmlNode = node as XmlElement;

			if (Tools.GetStringAttribute(xmlNode, "Caption") == string.Empty)
				return false;

			if (Tools.GetStringAttribute(xmlNode, "Width") == string.Empty ||
				Tools.GetIntAttribute(xmlNode, "Width") == 0)
				return false;

			if (!Tools.GetBoolAttribute(xmlNode, "IsDisplay"))
				return false;

			string conditions = Tools.GetStringAttribute(xmlNode, "Conditions");

			if (conditions.Length > 0 && SysPara.ExecuteParamLogic(conditions) == false)
				return false;

			return true;
		}

		/// <summary>
		/// Any failure in the query is logged and swallowed, leaving the grid with its previous
		/// data.
		/// </summary>
		public void SetData(string startDate, string endDate) {
			try {
				DataTable dt = GetVipList(startDate, endDate, false);
				dt = DeleteColumn(dt);
				dgvConsumeList.DataSource = dt;
			} catch (Exception ex) {
				Logger.WriteLine("UControlVIPConsumerList.SetData," + ex);
				return;
			}
		}

		/// <summary>
		/// 转义SQL字符串中的单引号
		/// </summary>
		private static string EscapeSqlText(string value) {
			// Doubles single quotes so a value can sit inside a quoted SQL literal; a null value
			// is returned as null.
			return value == null ? value : value.Replace("'", "''");
		}

		/// <summary>
		/// 通过日期查询
		/// </summary>
		/// <param name="init">是否是第一次查询</param>
		private DataTable GetVipList(string startDate, string endDate, bool init) {
			// dt stays null when no consumer ID is set or the online call fails with a message;
			// callers and DeleteColumn accept null.
			DataTable dt = null;

			string refID = this.refControl.RefID;
			string refNo = this.refControl.RefNo;
			string refName = this.refControl.RefName;

			string itemData = "";
			if (!string.IsNullOrEmpty(refNo)) {
				// Codes and names are paired by position, so refName needs at least as many
				// comma-separated parts as refNo.
				string[] refNos = refNo.Split(',');
				string[] refNames = refName.Split(',');
				for (int i = 0; i < refNos.Length; i++) {
					// The item filter is itself passed inside the quoted @fchrItem literal, so
					// each value is escaped twice. A quote in a code becomes four quotes, which
					// read as two quotes in the filter text and as one in the final comparison.
					string itemCode = EscapeSqlText(EscapeSqlText(refNos[i]));
					string itemName = EscapeSqlText(EscapeSqlText(refNames[i]));
					// In exclude mode each selected item adds an AND of two inequalities;
					// otherwise the pairs are ORed. For codes A1,B2 with names x,y the include
					// filter becomes ((fchrItemCode = 'A1' AND fchrItemName = 'x') OR
					// (fchrItemCode = 'B2' AND fchrItemName = 'y')) once the outer literal's
					// doubled quotes are read.
					if (this.refControl.IsExclude) {
						if (itemData.Length == 0) {
							itemData = string.Format("(fchrItemCode != ''{0}'' AND fchrItemName != ''{1}'')", itemCode, itemName);
						} else {
							itemData += string.Format(" AND (fchrItemCode != ''{0}'' AND fchrItemName != ''{1}'')", itemCode, itemName);
						}
					} else if (itemData.Length == 0) {
						itemData = string.Format("(fchrItemCode = ''{0}'' AND fchrItemName = ''{1}'')", itemCode, itemName);
					} else {
						itemData += string.Format(" OR (fchrItemCode = ''{0}'' AND fchrItemName = ''{1}'')", itemCode, itemName);
					}
				}
			}
			// The whole filter is wrapped in parentheses so that its ORs stay grouped when it is
			// combined with other conditions.
			if (itemData.Length > 0) {
				itemData = "(" + itemData + ")";
			}
			// The offline path queries only the local database through procVipRetailVouchDetail,
			// with @IsTop=1 on the first load.
			if (!Tools.GetBoolSysPara("VIPConsumeOnlineView"))//非联网
			{
				StringBuilder strSql = new StringBuilder();
				if (!strVipConsumerID.Equals("")) {
					if (!init)
						strSql.AppendFormat("Exec [procVipRetailVouchDetail] @StartDate='{0}',@EndDate='{1}',@fchrvipConsumerID='{2}',@fchrItem='{3}',@fchrRetailVouchID='{4}'", EscapeSqlText(startDate), EscapeSqlText(endDate), EscapeSqlText(strVipConsumerID), itemData, EscapeSqlText(presellBillID));
					else
						strSql.AppendFormat("Exec [procVipRetailVouchDetail] @StartDate='{0}',@EndDate='{1}',@fchrvipConsumerID='{2}',@fchrItem='{3}',@fchrRetailVouchID='{4}',@IsTop=1", EscapeSqlText(startDate), EscapeSqlText(endDate), EscapeSqlText(strVipConsumerID), itemData, EscapeSqlText(presellBillID));
					dt = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql.ToString()).Tables[0];
				}
			} else {
				string retMsg = "";
				int ret = -1;
				DataSet ds = new DataSet();
				if (!VipConsumerID.Equals("")) {
					if (init) {
						// The remote query takes its dates from the pickers, not from the
						// startDate/endDate strings. On the first load it passes 1 and no item
						// filter.
						ret = VIPOnlineOperater.QueryVIPRetailDetail(VipConsumerID, 1, this.dtpStart.Value.Date, this.dtpEnd.Value.Date, "", ref retMsg, ref ds);
					} else {
						ret = VIPOnlineOperater.QueryVIPRetailDetail(VipConsumerID, 0, this.dtpStart.Value.Date, this.dtpEnd.Value.Date, itemData, ref retMsg, ref ds);
					}
					// A failed remote call that returns a message shows it and yields null; a
					// failure without a message continues with the local data.
					if (ret == -1 && !string.IsNullOrEmpty(retMsg)) {
						RetailMessageBox.ShowExclamation(retMsg);
						return null;
					}
					//本地已有的单据
					//目标：若本地已产生单据则不再从网上查询该单据
					StringBuilder strSql = new StringBuilder();
					if (!init)
						strSql.AppendFormat("Exec [procVipRetailVouchDetail] @StartDate='{0}',@EndDate='{1}',@fchrvipConsumerID='{2}',@fchrItem='{3}',@fchrRetailVouchID='{4}',@Online=1", EscapeSqlText(startDate), EscapeSqlText(endDate), EscapeSqlText(strVipConsumerID), itemData, EscapeSqlText(presellBillID));
					else
						strSql.AppendFormat("Exec [procVipRetailVouchDetail] @StartDate='{0}',@EndDate='{1}',@fchrvipConsumerID='{2}',@fchrItem='{3}',@fchrRetailVouchID='{4}',@IsTop=1,@Online=1", EscapeSqlText(startDate), EscapeSqlText(endDate), EscapeSqlText(strVipConsumerID), itemData, EscapeSqlText(presellBillID));
					DataSet localds = new DataSet();
					localds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql.ToString());
					//获取最新的单据，合并到DataSet
					//因为初始化的时候离散查询时间默认是一年的消费记录，这里只需要显示最近的5条消费记录
					if (ds != null && ds.Tables[0].Rows.Count > 0) {
						if (localds != null && localds.Tables[0].Rows.Count > 0) {
							if (init) {
								if (Convert.ToDateTime(localds.Tables[0].Rows[0]["fdtmDate"]) >= Convert.ToDateTime(ds.Tables[0].Rows[0]["fdtmDate"])) {
									ds = localds;
								}
							} else {
								ds.Merge(localds);
							}
						}
					} else if (localds != null && localds.Tables[0].Rows.Count > 0) {
						ds = localds;
					}
					dt = ds.Tables[0];
				}
			}

			// After a first load, the start picker moves to the newest record's date and the end
			// picker to now, so a later Query covers the period from that record. An unparsable
			// date leaves both pickers unchanged.
			if (init && dt != null && dt.Rows.Count > 0) {
				string fdtmDate = Tools.GetStringColumnValue(dt.Rows[0]["fdtmDate"]);
				DateTime dtDate = System.DateTime.Now;
				if (DateTime.TryParse(fdtmDate, out dtDate)) {
					//初始化开始时间和结束时间为最新的离散消费记录
					this.dtpStart.Value = dtDate;
					this.dtpEnd.Value = System.DateTime.Now;
				}
			}

			return dt;
		}

		private DataGridViewCellStyle GetDefaultCellStyle(XmlNode node) {
			XmlElement xmlNode = node as XmlElement;

			DataGridViewCellStyle defaultStyle = new DataGridViewCellStyle();

			string attributeValue = Tools.GetStringAttribute(xmlNode, "Align");

			string format = Tools.GetStringAttribute(xmlNode, "Format");

			// Alignment accepts either a word or a code: RIGHT or 1 gives right, CENTER or 2 gives
			// center, and anything else gives left.
			switch (attributeValue.ToUpper()) {
				case "RIGHT":
				case "1":
					defaultStyle.Alignment = DataGridViewContentAlignment.MiddleRight;
					break;
				case "CENTER":
				case "2":
					defaultStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
					break;
				default:
					defaultStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;
					break;
			}

			// Letter codes take the system's quantity, price, money, date or date-time formats. A
			// digit from 0 to 6 sets that many decimal places, for example 2 becomes 0.00. An
			// empty value sets no format, and anything else is used as a raw .NET format string.
			switch (format.ToUpper()) {
				case "Q":
					defaultStyle.Format = SysPara.FormatQuantity();
					break;
				case "P":
					defaultStyle.Format = SysPara.FormatPrice();
					break;
				case "M":
					defaultStyle.Format = SysPara.FormatMoney();
					break;
				case "D":
					defaultStyle.Format = SysPara.FormatDate();
					break;
				case "T":
					defaultStyle.Format = SysPara.FormatDateTime();
					break;
				case "0":
				case "1":
				case "2":
				case "3":
				case "4":
				case "5":
				case "6":
					defaultStyle.Format = string.Format("0.{0}", new string('0', int.Parse(format)));
					break;
				case "":
					break;
				default:
					defaultStyle.Format = format;
					break;
			}

			defaultStyle.WrapMode = DataGridViewTriState.False;
			// An empty NullValue makes DBNull cells show blank instead of the grid's default null
			// text.
			defaultStyle.NullValue = string.Empty;

			return defaultStyle;
		}

		/// <summary>
		/// 查看
		/// </summary>
		private void btnQuery_Click(object sender, EventArgs e) {
			// The range always covers whole days, from midnight of the start date to the last
			// millisecond of the end date, in the same text form that InitGrid uses.
			string strStarTime = dtpStart.Value.ToString("yyyy-MM-dd") + " 0:00:00.000";
			string strEndTime = dtpEnd.Value.ToString("yyyy-MM-dd") + " 23:59:59.999";
			SetData(strStarTime, strEndTime);
		}

		/// <summary>
		/// VIPCode
		/// </summary>
		public string vipCode {
			get {
				return _vipCode;
			}
			set {
				_vipCode = value;

			}
		}

		public string PresellBillID {
			get { return presellBillID; }
			set { presellBillID = value; }
		}
		#endregion
		/// <summary>
		/// The pickers default to one year back through today and use the system's date format;
		/// InitGrid later moves them to the newest record's date.
		/// </summary>
		public void Init() {
			RetailTools.SetRefControlType(ref refControl);
			RetailTools.SetBtnStyle(ref btnQuery, "", "formBtn.png", "formBtn_a.png", Color.FromArgb(33, 108, 175));
			this.dtpStart.Text = DateTime.Now.AddYears(-1).ToString("yyyy-MM-dd");
			this.dtpEnd.Text = DateTime.Now.ToString("yyyy-MM-dd");
			this.dtpStart.CustomFormat = SysPara.FormatDate();
			this.dtpEnd.CustomFormat = SysPara.FormatDate();
		}

		private void picClose_Click(object sender, EventArgs e) {
			if (DisplayEvent != null)
				DisplayEvent(this, new gerenalEventAgrs(Name, GetType().ToString(), "DisplayEvent", e));

			// The event is raised before hiding, so handlers run while the control is still
			// visible.
			this.Visible = false;
		}

		private void ApplyUIText() {
			this.lblTime.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlVIPConsumeList_lblTime_Text;
			this.btnQuery.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlVIPConsumeList_btnQuery_Text;
			this.refControl.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlVIPConsumeList_refControl_Caption;
			this.refControl.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlVIPConsumeList_refControl_ToolTips;
		}

		protected override void Dispose(bool disposing) {
			if (disposing && (components != null)) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Designer-generated layout: a top panel holds the date pickers, the item picker and the
		/// Query button, and the grid fills the rest. InitGrid later overrides most of the grid
		/// styling set here.
		/// </summary>
		private void InitializeComponent() {
			this.components = new System.ComponentModel.Container();
			System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
			this.panel1 = new System.Windows.Forms.Panel();
			this.refControl = new URefControl();
			this.panel3 = new System.Windows.Forms.Panel();
			this.lblTime = new System.Windows.Forms.Label();
			this.dtpEnd = new System.Windows.Forms.DateTimePicker();
			this.dtpStart = new System.Windows.Forms.DateTimePicker();
			this.panel2 = new System.Windows.Forms.Panel();
			this.btnQuery = new UButton();
			this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
			this.dgvConsumeList = new UControlDataGrid();
			this.panel1.SuspendLayout();
			this.panel3.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.dgvConsumeList)).BeginInit();
			this.SuspendLayout();
			// 
			// panel1
			// 
			this.panel1.BackColor = System.Drawing.SystemColors.ControlLightLight;
			this.panel1.Controls.Add(this.refControl);
			this.panel1.Controls.Add(this.panel3);
			this.panel1.Controls.Add(this.panel2);
			this.panel1.Controls.Add(this.btnQuery);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.panel1.Location = new System.Drawing.Point(0, 0);
			this.panel1.Name = "panel1";
			this.panel1.Padding = new System.Windows.Forms.Padding(0, 3, 3, 3);
			this.panel1.Size = new System.Drawing.Size(445, 45);
			this.panel1.TabIndex = 7;
			// 
			// refControl
			// 
			this.refControl.AllowExclude = false;
			this.refControl.AllowNull = false;
			this.refControl.AlwaysShowSelForm = false;
			this.refControl.AutoCaptionWidth = false;
			this.refControl.AutoTrim = true;
			this.refControl.BackText = "";
			this.refControl.Caption = "商品名称：";
			this.refControl.ClearTextWhenLeave = "true";
			this.refControl.ColSpan = 1;
			this.refControl.ControlValue = "";
			this.refControl.CustomDataGridDoubleClick = false;
			this.refControl.CustomSQL = null;
			this.refControl.CustomWhereCondition = null;
			this.refControl.Dock = System.Windows.Forms.DockStyle.Fill;
			this.refControl.EnableControl = "True";
			this.refControl.FillControlOnTextLeave = true;
			this.refControl.FocusOnFilter = false;
			this.refControl.Format = null;
			this.refControl.FormatType = null;
			this.refControl.IgnoreTextChange = false;
			this.refControl.InincludedSQL = "";
			this.refControl.InitControlValueSQL = null;
			this.refControl.IsExclude = false;
			this.refControl.IsGetNameByID = false;
			this.refControl.IsShowType = false;
			this.refControl.IsTouchPanelStyle = false;
			this.refControl.LMark = "";
			this.refControl.Location = new System.Drawing.Point(237, 3);
			this.refControl.MaxSelectCount = 2147483647;
			this.refControl.MultiSelect = 0;
			this.refControl.Name = "refControl";
			this.refControl.Operator = "";
			this.refControl.PageNumber = null;
			this.refControl.ParentCondition = "";
			this.refControl.ParserParentCondition = "";
			this.refControl.QueryValue = "{##}{##}";
			this.refControl.RefElementHeight = 60;
			this.refControl.RefElementWidth = 80;
			this.refControl.RefID = "";
			this.refControl.RefName = "";
			this.refControl.RefNo = "";
			this.refControl.ResultXMl = "";
			this.refControl.RMark = "";
			this.refControl.SelectedDataSet = null;
			this.refControl.SelectedPanelHeight = 100;
			this.refControl.SelectedPanelVisible = false;
			this.refControl.SelectForm = null;
			this.refControl.SelectFormHeight = 480;
			this.refControl.SelectFormWidth = 640;
			this.refControl.ShowBtnClear = true;
			this.refControl.Size = new System.Drawing.Size(111, 39);
			this.refControl.TabIndex = 11;
			this.refControl.TempalteID = "Ref_Item";
			this.refControl.TextMaxLen = "256";
			this.refControl.ToolTips = "标题";
			this.refControl.TypeTemplateID = "";
			this.refControl.UseTextValue = false;
			// 
			// panel3
			// 
			this.panel3.BackColor = System.Drawing.Color.Transparent;
			this.panel3.Controls.Add(this.lblTime);
			this.panel3.Controls.Add(this.dtpEnd);
			this.panel3.Controls.Add(this.dtpStart);
			this.panel3.Dock = System.Windows.Forms.DockStyle.Left;
			this.panel3.Location = new System.Drawing.Point(0, 3);
			this.panel3.Name = "panel3";
			this.panel3.Size = new System.Drawing.Size(237, 39);
			this.panel3.TabIndex = 13;
			// 
			// lblTime
			// 
			this.lblTime.AutoSize = true;
			this.lblTime.Location = new System.Drawing.Point(108, 15);
			this.lblTime.Name = "lblTime";
			this.lblTime.Size = new System.Drawing.Size(17, 12);
			this.lblTime.TabIndex = 6;
			this.lblTime.Text = "至";
			// 
			// dtpEnd
			// 
			this.dtpEnd.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
			this.dtpEnd.Location = new System.Drawing.Point(131, 11);
			this.dtpEnd.Name = "dtpEnd";
			this.dtpEnd.Size = new System.Drawing.Size(95, 21);
			this.dtpEnd.TabIndex = 8;
			// 
			// dtpStart
			// 
			this.dtpStart.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
			this.dtpStart.Location = new System.Drawing.Point(3, 11);
			this.dtpStart.Name = "dtpStart";
			this.dtpStart.Size = new System.Drawing.Size(99, 21);
			this.dtpStart.TabIndex = 7;
			// 
			// panel2
			// 
			this.panel2.BackColor = System.Drawing.Color.Transparent;
			this.panel2.Dock = System.Windows.Forms.DockStyle.Right;
			this.panel2.Location = new System.Drawing.Point(348, 3);
			this.panel2.Name = "panel2";
			this.panel2.Size = new System.Drawing.Size(16, 39);
			this.panel2.TabIndex = 12;
			// 
			// btnQuery
			// 
			this.btnQuery.AutoSizeWithBackgroudImage = false;
			this.btnQuery.BackColor = System.Drawing.Color.Transparent;
			this.btnQuery.BorderColor = System.Drawing.SystemColors.ControlText;
			this.btnQuery.BorderSize = 1F;
			this.btnQuery.DialogResult = System.Windows.Forms.DialogResult.None;
			this.btnQuery.Dock = System.Windows.Forms.DockStyle.Right;
			this.btnQuery.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
			this.btnQuery.ForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			this.btnQuery.GroupName = "";
			this.btnQuery.HightLightBackColor = System.Drawing.SystemColors.Control;
			this.btnQuery.HightLightBackgroundImage = null;
			this.btnQuery.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
			this.btnQuery.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
			this.btnQuery.HightLightForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			this.btnQuery.Image = null;
			this.btnQuery.IsHightLight = false;
			this.btnQuery.IsLinearGradientBack = false;
			this.btnQuery.IsRoundCorner = false;
			this.btnQuery.LinearGradientFrontColor = System.Drawing.Color.White;
			this.btnQuery.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			this.btnQuery.LinearGradientScale = 1F;
			this.btnQuery.Location = new System.Drawing.Point(364, 3);
			this.btnQuery.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.btnQuery.MouseDownBackColor = System.Drawing.Color.Transparent;
			this.btnQuery.MouseDownBackgroundImage = null;
			this.btnQuery.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
			this.btnQuery.MouseDownForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			this.btnQuery.MouseEnterBackgroundImage = null;
			this.btnQuery.Name = "btnQuery";
			this.btnQuery.Size = new System.Drawing.Size(78, 39);
			this.btnQuery.TabIndex = 9;
			this.btnQuery.Text = "查询";
			this.btnQuery.TextImagePadding = 0;
			this.btnQuery.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
			this.btnQuery.Title = "";
			this.btnQuery.ToolTips = "";
			this.btnQuery.VKCode = ((short)(0));
			this.btnQuery.Click += new System.EventHandler(this.btnQuery_Click);
			// 
			// dgvConsumeList
			// 
			this.dgvConsumeList.AllowUserToAddRows = false;
			this.dgvConsumeList.AllowUserToDeleteRows = false;
			this.dgvConsumeList.AllowUserToOrderColumns = true;
			this.dgvConsumeList.AllowUserToResizeRows = false;
			dataGridViewCellStyle1.BackColor = System.Drawing.Color.AliceBlue;
			this.dgvConsumeList.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
			this.dgvConsumeList.BackgroundColor = System.Drawing.Color.White;
			this.dgvConsumeList.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.dgvConsumeList.ColumnHeaderBackgroudImage = null;
			this.dgvConsumeList.ColumnHeaderBorderBottomColor = System.Drawing.Color.FromArgb(100, 176, 243);
			this.dgvConsumeList.ColumnHeaderBorderRightColor = System.Drawing.Color.FromArgb(148, 183, 241);
			dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
			dataGridViewCellStyle2.BackColor = System.Drawing.Color.AliceBlue;
			dataGridViewCellStyle2.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Bold);
			dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText;
			dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
			dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
			this.dgvConsumeList.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
			this.dgvConsumeList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
			this.dgvConsumeList.CurrentRowIndex = -1;
			this.dgvConsumeList.Dock = System.Windows.Forms.DockStyle.Fill;
			this.dgvConsumeList.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
			this.dgvConsumeList.GridColor = System.Drawing.Color.LightSteelBlue;
			this.dgvConsumeList.IsFormRetail = true;
			this.dgvConsumeList.IsShowRowHead = true;
			this.dgvConsumeList.Location = new System.Drawing.Point(0, 45);
			this.dgvConsumeList.MultiSelect = false;
			this.dgvConsumeList.Name = "dgvConsumeList";
			this.dgvConsumeList.ReadOnly = true;
			this.dgvConsumeList.RowCellHighLightBackgroundImage = null;
			this.dgvConsumeList.RowHeaderBackgroundImage = null;
			this.dgvConsumeList.RowHeaderFont = new System.Drawing.Font("宋体", 9F);
			this.dgvConsumeList.RowHeaderForeColor = System.Drawing.Color.White;
			this.dgvConsumeList.RowHeaderHighLightBackgroundImage = null;
			dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			dataGridViewCellStyle3.BackColor = System.Drawing.Color.AliceBlue;
			dataGridViewCellStyle3.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
			dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText;
			dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
			dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
			this.dgvConsumeList.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
			this.dgvConsumeList.RowHeadersWidth = 40;
			this.dgvConsumeList.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
			this.dgvConsumeList.RowTemplate.Height = 23;
			this.dgvConsumeList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
			this.dgvConsumeList.Size = new System.Drawing.Size(445, 134);
			this.dgvConsumeList.TabIndex = 8;
			// 
			// UControlVIPConsumeList
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.dgvConsumeList);
			this.Controls.Add(this.panel1);
			this.Name = "UControlVIPConsumeList";
			this.Size = new System.Drawing.Size(445, 179);
			this.panel1.ResumeLayout(false);
			this.panel3.ResumeLayout(false);
			this.panel3.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.dgvConsumeList)).EndInit();
			this.ResumeLayout(false);
		}

	}
}
