/*
 * A WinForms control that lists when a VIP member's points stay valid or expire, and lets the user
 * filter that list by a warning date, a number of days ahead and a status. InitGrid must run
 * first: it fills the status drop-down and builds the grid columns and their formats from the XML
 * configuration. The query button checks the days box and calls SetData. SetData calls
 * GetVipValidate, which asks VIPOnlineOperater for the member held in VipConsumerID and binds the
 * first returned table to the grid. Closing raises DisplayEvent and then hides the control.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components;
using System.IO;
using System.Xml;
using UFIDA.Retail.NPos;
using UFIDA.Retail.Business.Common;
namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// Holds the filter bar (date picker, days box, status combo, query button) above the
    /// dgvValidate grid, all created in InitializeComponent.
    /// </summary>
    public class UControlVIPPointValidate : UserControl
    {
        /// <summary>
        /// Backing field for VipConsumerID, the member that GetVipValidate queries; the query is
        /// skipped while it is an empty string.
        /// </summary>
        private string strVipConsumerID;
        /// <summary>
        /// 会员ID
        /// </summary>
        public string VipConsumerID
        {
            get { return strVipConsumerID; }
            set { strVipConsumerID = value; }
        }
        string presellBillID = "";
        /// <summary>
        /// Private delegate behind DisplayEvent; the explicit add/remove accessors keep it
        /// reachable so picClose_Click can invoke it directly.
        /// </summary>
        private UFIDA.Retail.Components.CustomEventHandler displayEventHandler;
        public event UFIDA.Retail.Components.CustomEventHandler DisplayEvent
        {
            add
            {
                displayEventHandler += value;
            }
            remove
            {
                displayEventHandler -= value;
            }
        }

        /// <summary>
        /// The order matters: ApplyUIText and Init both touch btnQuery, which exists only after
        /// InitializeComponent has run.
        /// </summary>
        public UControlVIPPointValidate()
        {
            InitializeComponent();
            ApplyUIText();
            Init();
        }

        /// <summary>
        /// Write-only from outside; InitGrid overwrites it with the grid's current width.
        /// </summary>
        private int gridWidth = 0;
        public int GridWidth
        {
            set { gridWidth = value; }
        }

        /// <summary>
        /// Rebuilds the status filter and all grid columns from the Column nodes under
        /// /Root/VipConsumer/PointValidateDate, then applies the fixed grid look; call it again
        /// after the configuration changes.
        /// </summary>
        public void InitGrid(XmlDocument doc)
        {
            //初始化预警状态的下拉菜单
            DataTable temState = new DataTable();
            temState.Columns.Add("display",typeof(string));
            temState.Columns.Add("value", typeof(string));
            // The status values are passed straight to the query: "" for all, "1" for valid, "0"
            // for expired.
            temState.Rows.Add(new object[] { "全部", "" });
            temState.Rows.Add(new object[] { "有效", "1" });
            temState.Rows.Add(new object[] { "过期失效", "0" });
            temState.AcceptChanges();
            cmbStatus.DataSource = temState;
            cmbStatus.DisplayMember = "display";
            cmbStatus.ValueMember = "value";
            // Index 1 selects "有效", so the first query shows only valid points unless the user
            // changes it.
            cmbStatus.SelectedIndex = 1;


            XmlNodeList columns = doc.SelectNodes("/Root/VipConsumer/PointValidateDate/Column");

            int width = 0, count = 0;

            dgvValidate.Columns.Clear();

            DataGridViewColumn column = new DataGridViewTextBoxColumn();

            string strVal = "";

            foreach (XmlNode node in columns)
            {
                column = new DataGridViewTextBoxColumn();

                column.HeaderText = Tools.GetStringAttribute(node as XmlElement, "Caption");

                strVal = Tools.GetStringAttribute(node as XmlElement, "Name");

                column.DataPropertyName = strVal;

                // Columns are named in lower case while DataPropertyName keeps the configured
                // case; DeleteColumn relies on the lower-case names to match table columns.
                column.Name = strVal.ToLower();

                column.Visible = GetColumnIsVisible(node);

                // Hidden columns keep their default width and style and are not counted, so they
                // take no share of the leftover width.
                if (column.Visible)
                {
                    column.Width =Tools.GetIntAttribute(node as XmlElement, "Width");
                    count++;
                    width += column.Width;
                    column.DefaultCellStyle = GetDefaultCellStyle(node);
                }

                column.SortMode = DataGridViewColumnSortMode.NotSortable;

                dgvValidate.Columns.Add(column);
            }


            gridWidth = dgvValidate.Width;

            // The leftover is the row header width at this point (40 from the designer) minus the
            // summed visible widths. Example: visible widths 10 and 15 give 40 - 25 = 15.
            width = dgvValidate.RowHeadersWidth - width;

            if (width > 0 && count > 0)
            {
                // Integer division. Continuing the example: 15 / 2 = 7, each visible column gains
                // 7, and 1 remains.
                int aver = width / count;

                DataGridViewColumn lastcolumn = null;

                foreach (DataGridViewColumn col in dgvValidate.Columns)
                {
                    if (col.Visible)
                    {
                        col.Width += aver;
                        width -= aver;
                        lastcolumn = col;
                    }
                }

                // The remainder from the division goes to the last visible column (the 1 in the
                // example). lastcolumn is non-null here because count > 0 means at least one
                // column was marked visible.
                lastcolumn.Width += width;
            }

            Color gridLine = Color.Gainsboro;

            Color headerTextColor = Color.Black;

            DataGridViewCellStyle colHeaderStyle = new DataGridViewCellStyle();

            colHeaderStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

            colHeaderStyle.Font = new Font("宋体", 9, FontStyle.Regular, GraphicsUnit.Point);

            colHeaderStyle.ForeColor = Color.FromArgb(33, 108, 175);
            colHeaderStyle.BackColor = Color.White;

            this.dgvValidate.ColumnHeadersDefaultCellStyle.ApplyStyle(colHeaderStyle);

            DataGridViewCellStyle colCellStyle = new DataGridViewCellStyle();

            colCellStyle.Font = new Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
            colCellStyle.ForeColor = Color.Black;
            colCellStyle.BackColor = Color.White;

            // These styles replace the AliceBlue backgrounds set in InitializeComponent;
            // alternating rows become Gainsboro.
            this.dgvValidate.DefaultCellStyle.ApplyStyle(colCellStyle);

            DataGridViewCellStyle colCellStyleAlternative = new DataGridViewCellStyle();

            colCellStyleAlternative.Font = new Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);

            colCellStyleAlternative.ForeColor = headerTextColor;

            colCellStyleAlternative.BackColor = gridLine;

            this.dgvValidate.AlternatingRowsDefaultCellStyle.ApplyStyle(colCellStyleAlternative);

            this.dgvValidate.RowTemplate.Height = 39;

            this.dgvValidate.ColumnHeadersHeight = 24;

            // The row header width is narrowed to 24 only after the width split above has used the
            // previous value.
            this.dgvValidate.RowHeadersWidth = 24;

            dgvValidate.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing;

            this.dgvValidate.CellBorderStyle = DataGridViewCellBorderStyle.Single;

            this.dgvValidate.GridColor = Color.FromArgb(210, 224, 235);

            this.dgvValidate.BorderStyle = BorderStyle.None;

            // Each call loads a new Bitmap from disk, so the images in the Images folder must
            // exist when InitGrid runs.
            dgvValidate.RowCellHighLightBackgroundImage = getImage("tableData_bg_h.png");
            dgvValidate.ColumnHeaderBackgroudImage = getImage("tableHead_bg.png");
            dgvValidate.RowHeaderBackgroundImage = getImage("tableNum_bg.png");
            dgvValidate.RowHeaderHighLightBackgroundImage = getImage("tableNum_bg_h.png");
            dgvValidate.RowHeaderFont = new Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
            dgvValidate.RowHeaderForeColor = Color.White;

            dgvValidate.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
        }
        /// <summary>
        /// Resolves the image from an Images folder beside the parent of the application's startup
        /// directory. For example, a startup path of C:\App\bin gives C:\App\Images\name. The
        /// Bitmap constructor throws if the file can't be loaded.
        /// </summary>
        public Image getImage(string ImageName)
        {
            DirectoryInfo d = new DirectoryInfo(Application.StartupPath);
            string path = System.IO.Path.Combine(System.IO.Path.Combine(d.Parent.FullName, "Images"), ImageName);
            Image img = new Bitmap(path);
            return img;
        }
        /// <summary>
        /// Only columns whose lower-cased name contains "fchrfree" are looked up. The caption
        /// becomes fchrItemName from the row whose fchrFieldName matches, case-insensitively, with
        /// the last match winning; otherwise the passed caption is returned.
        /// </summary>
        private string GetCaption(DataTable objTFree, string caption, string columnName)
        {
            columnName = columnName.ToLower();

            if (!columnName.Contains("fchrfree"))
            {
                return caption;
            }

            for (int i = 0; i < objTFree.Rows.Count; i++)
            {
                if (objTFree.Rows[i]["fchrFieldName"].ToString().ToLower().Equals(columnName.ToLower()))
                {
                    caption = objTFree.Rows[i]["fchrItemName"].ToString();
                }
            }

            return caption;
        }
        /// <summary>
        /// Iterates over a copy so that removing columns from objTable doesn't shift the loop
        /// index. Table columns with no grid column of the same lower-case name are dropped, and
        /// the same table is returned.
        /// </summary>
        private DataTable DeleteColumn(DataTable objTable)
        {
            DataTable objTable2 = objTable.Copy();
            string strVal = "";
            for (int i = 0; i < objTable2.Columns.Count; i++)
            {
                strVal = objTable2.Columns[i].ColumnName.ToLower();

                if (!dgvValidate.Columns.Contains(strVal))
                {
                    objTable.Columns.Remove(strVal);
                }
            }


            return objTable;
        }
        /// <summary>
        /// 在DataGrid中，是否显示该列
        /// </summary>
        private bool GetColumnIsVisible(XmlNode node)
        {
            XmlElement element = node as XmlElement;

            //显示在列表中的文字为空
            if (Tools.GetStringAttribute(element, "Caption") == string.Empty)
            {
                return false;
            }

            //设置显示列宽为0或者为空
            if (Tools.GetStringAttribute(element, "Width") == string.Empty || Tools.GetIntAttribute(element,"Width") == 0)
            {
                return false;
            }
            //配置中，该列的显示条件不满足
            string strConditions = Tools.GetStringAttribute(element, "Conditions");
            if (strConditions.Length > 0 && !SysPara.ExecuteParamLogic(strConditions))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// 设置数据
        /// </summary>
        public void SetData(string startDate, string days, string status)
        {
            if (string.IsNullOrEmpty(startDate) && string.IsNullOrEmpty(days) && string.IsNullOrEmpty(status))
            {
                RetailMessageBox.ShowExclamation("请检查您的输入参数！");
                return;
            }
            try
            {
                DataTable objDataTable = GetVipValidate(startDate, days, status, false);
                dgvValidate.Refresh();
                dgvValidate.DataSource = objDataTable;
            }
            catch (Exception ex)
            {
                Logger.WriteLine("UControlVIPConsumerList.SetData," + ex.ToString());
            }
        }
        /// <summary>
        /// Returns the first table of the result only when the query returns 0. Any other code
        /// shows the server message, or a generic one when the message is empty, and returns null.
        /// With an empty VipConsumerID no query runs and null is returned. The init flag has no
        /// effect on the result.
        /// </summary>
        private DataTable GetVipValidate(string startDate, string days, string status, bool init)
        {
            DataSet tempDs = new DataSet();
            int result = 99;
            string strMsg = string.Empty;//消息提示
            DataTable validateData = null;
            if (!VipConsumerID.Equals(""))
            {
                result = VIPOnlineOperater.QueryVIPPointValidate(VipConsumerID, startDate, days, status, ref strMsg, ref tempDs);
                if (result == 0)
                {
                    validateData = tempDs.Tables[0];
                }
                else if (!string.IsNullOrEmpty(strMsg))
                {
                    RetailMessageBox.ShowExclamation(strMsg);
                }
                else
                {
                    RetailMessageBox.ShowExclamation("查询失败，未知错误！");
                }
            }
            
            return validateData;
        }
        /// <summary>
        /// 设置默认样式
        /// </summary>
        private DataGridViewCellStyle GetDefaultCellStyle(XmlNode node)
        {
            XmlElement element = node as XmlElement;

            DataGridViewCellStyle style = new DataGridViewCellStyle();

            //整列文本对齐方式
            string strAlign = Tools.GetStringAttribute(element, "Align");

            string strFormat = Tools.GetStringAttribute(element, "Format");
            //配置对齐方式：左、右、中
            switch (strAlign.ToUpper())
            {
                // Align accepts a word or a code: "RIGHT" or "1" gives right, "CENTER" or "2"
                // gives center, and anything else, including empty, gives left.
                case "RIGHT":
                case "1":
                    style.Alignment = DataGridViewContentAlignment.MiddleRight;
                    break;
                case "CENTER":
                case "2":
                    style.Alignment = DataGridViewContentAlignment.MiddleCenter;
                    break;
                default:
                    style.Alignment = DataGridViewContentAlignment.MiddleLeft;
                    break;
            }

            //配置的显示格式：按独立存储的方式定义或者配置的Column节点有固定的值，将其转换为客户程序设定的格式
            //否则直接使用配置的格式
            switch (strFormat.ToUpper())
            {
                case "Q":
                    style.Format = SysPara.FormatQuantity();
                    break;
                case "P":
                    style.Format = SysPara.FormatPrice();
                    break;
                case "M":
                    style.Format = SysPara.FormatMoney();
                    break;
                case "D":
                    style.Format = SysPara.FormatDate();
                    break;
                case "T":
                    style.Format = SysPara.FormatDateTime();
                    break;
                case "V":
                    style.Format = SysPara.FormatVIPPoint();
                    break;
                // A single digit n becomes "0." followed by n zeros; for example "3" gives
                // "0.000".
                case "0":
                case "1":
                case "2":
                case "3":
                case "4":
                case "5":
                case "6":
                    style.Format = string.Format("0.{0}", new string('0', int.Parse(strFormat)));
                    break;
                // An empty Format leaves the style's Format unset, so values show with their
                // default text.
                case "":
                    break;
                // Any other text is used as a .NET format string as written.
                default:
                    style.Format = strFormat;
                    break;
            }

            style.WrapMode = DataGridViewTriState.False;

            // Null cells show as blank text.
            style.NullValue = string.Empty;

            return style;
        }

        /// <summary>
        /// The days box is optional, but when filled it must parse as an int of 0 or more; the key
        /// filter alone doesn't stop letters from being typed. The date is sent as the picker's
        /// text in yyyy-MM-dd form, and the days as the raw text.
        /// </summary>
        private void btnQuery_Click(object sender, EventArgs e)
        {

            if (txtDays.TextLength > 0)
            {
                int Days;
                bool flag = true;
                if (!int.TryParse(txtDays.Text, out Days))
                {
                    flag = false;
                }
                else if (Days < 0)
                {
                    flag = false;
                }

                if (!flag)
                {
                    RetailMessageBox.ShowInformation("预警天数必须为整型正数！");
                    return;
                }
            }
            SetData(dtpStart.Text, txtDays.Text, Tools.GetStringColumnValue(cmbStatus.SelectedValue));

        }
        /// <summary>
        /// Stored only; the query doesn't read it.
        /// </summary>
        public string vipCode
        {
            get
            {
                return _vipCode;
            }
            set
            {
                _vipCode = value;
            }
        }
        /// <summary>
        /// Stored only; the query doesn't read it.
        /// </summary>
        public string PresellBillID
        {
            get
            {
                return presellBillID;
            }
            set
            {
                presellBillID = value;
            }
        }
        private string _vipCode;

        /// <summary>
        /// Gives btnQuery its normal and active background images and the blue text colour used
        /// elsewhere in the control.
        /// </summary>
        public void Init()
        {
             RetailTools.SetBtnStyle(ref btnQuery, "", "formBtn.png", "formBtn_a.png", Color.FromArgb(33, 108, 175));
        }

        /// <summary>
        /// Listeners are notified before the control hides itself. The control is only hidden, not
        /// disposed, so it can be shown again with its last results.
        /// </summary>
        private void picClose_Click(object sender, EventArgs e)
        {
            if (displayEventHandler != null)
            {
                displayEventHandler(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "DisplayEvent", e));
            }

            this.Visible = false;
        }

        /// <summary>
        /// Replaces the designer's button text with the resource string.
        /// </summary>
        private void ApplyUIText()
        {
            btnQuery.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlVIPConsumeList_btnQuery_Text;
        }
        /// <summary>
        /// Rejects a digit once the box already holds 4 characters, even when some text is
        /// selected. Other keys are not filtered here.
        /// </summary>
        private void txtDays_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (Char.IsDigit(e.KeyChar))
            {
                if (txtDays.TextLength >= 4)
                {
                    e.Handled = true;
                }
            }
        }

        private System.ComponentModel.IContainer components = null;
        private ToolTip toolTip1;
        public UControlDataGrid dgvValidate;
        private UFIDA.Retail.Components.UButton btnQuery;
        private Panel panel3;
        private Label lblTime;
        private DateTimePicker dtpStart;
        private Panel panel1;
        private ToolTip toolTip2;
        private ComboBox cmbStatus;
        private Label label2;
        private TextBox txtDays;
        private Label label1;

        /// <summary>
        /// Disposes the designer's component container (the tooltips) before the base control's own
        /// cleanup.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout. txtDays starts at 60, and the grid's colours, row height and row header
        /// width set here are replaced later by InitGrid.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            DataGridViewCellStyle dataGridViewCellStyle1 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle2 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle3 = new DataGridViewCellStyle();
            this.toolTip1 = new ToolTip(this.components);
            this.dgvValidate = new UControlDataGrid();
            this.btnQuery = new UFIDA.Retail.Components.UButton();
            this.panel3 = new Panel();
            this.cmbStatus = new ComboBox();
            this.label2 = new Label();
            this.txtDays = new TextBox();
            this.label1 = new Label();
            this.lblTime = new Label();
            this.dtpStart = new DateTimePicker();
            this.panel1 = new Panel();
            this.toolTip2 = new ToolTip(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.dgvValidate)).BeginInit();
            this.panel3.SuspendLayout();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // dgvValidate
            // 
            this.dgvValidate.AllowUserToAddRows = false;
            this.dgvValidate.AllowUserToDeleteRows = false;
            this.dgvValidate.AllowUserToOrderColumns = true;
            this.dgvValidate.AllowUserToResizeRows = false;
            dataGridViewCellStyle1.BackColor = Color.AliceBlue;
            this.dgvValidate.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
            this.dgvValidate.BackgroundColor = Color.White;
            this.dgvValidate.BorderStyle = BorderStyle.Fixed3D;
            this.dgvValidate.ColumnHeaderBackgroudImage = null;
            this.dgvValidate.ColumnHeaderBorderBottomColor = Color.FromArgb(100, 176, 243);
            this.dgvValidate.ColumnHeaderBorderRightColor = Color.FromArgb(148, 183, 241);
            dataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle2.BackColor = Color.AliceBlue;
            dataGridViewCellStyle2.Font = new Font("宋体", 9F, FontStyle.Bold);
            dataGridViewCellStyle2.ForeColor = SystemColors.WindowText;
            dataGridViewCellStyle2.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = DataGridViewTriState.False;
            this.dgvValidate.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
            this.dgvValidate.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            this.dgvValidate.CurrentRowIndex = -1;
            this.dgvValidate.Dock = DockStyle.Fill;
            this.dgvValidate.EditMode = DataGridViewEditMode.EditProgrammatically;
            this.dgvValidate.GridColor = Color.LightSteelBlue;
            this.dgvValidate.IsFormRetail = false;
            this.dgvValidate.IsShowRowHead = true;
            this.dgvValidate.Location = new Point(0, 45);
            this.dgvValidate.MultiSelect = false;
            this.dgvValidate.Name = "dgvValidate";
            this.dgvValidate.ReadOnly = true;
            this.dgvValidate.RowCellHighLightBackgroundImage = null;
            this.dgvValidate.RowHeaderBackgroundImage = null;
            this.dgvValidate.RowHeaderFont = new Font("宋体", 9F);
            this.dgvValidate.RowHeaderForeColor = Color.White;
            this.dgvValidate.RowHeaderHighLightBackgroundImage = null;
            dataGridViewCellStyle3.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = Color.AliceBlue;
            dataGridViewCellStyle3.Font = new Font("宋体", 9F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(134)));
            dataGridViewCellStyle3.ForeColor = SystemColors.WindowText;
            dataGridViewCellStyle3.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = DataGridViewTriState.True;
            this.dgvValidate.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
            this.dgvValidate.RowHeadersWidth = 40;
            this.dgvValidate.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.dgvValidate.RowTemplate.Height = 23;
            this.dgvValidate.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.dgvValidate.Size = new Size(514, 134);
            this.dgvValidate.TabIndex = 10;
            // 
            // btnQuery
            // 
            this.btnQuery.AutoSizeWithBackgroudImage = false;
            this.btnQuery.BackColor = Color.Transparent;
            this.btnQuery.BorderColor = SystemColors.ControlText;
            this.btnQuery.BorderSize = 1F;
            this.btnQuery.DialogResult = DialogResult.None;
            this.btnQuery.DisabledBackgroundImage = null;
            this.btnQuery.DisabledForeColor = Color.FromArgb(173, 173, 173);
            this.btnQuery.Dock = DockStyle.Right;
            this.btnQuery.Font = new Font("宋体", 10.5F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(134)));
            this.btnQuery.ForeColor = Color.FromArgb(33, 108, 175);
            this.btnQuery.GroupName = "";
            this.btnQuery.HightLightBackColor = SystemColors.Control;
            this.btnQuery.HightLightBackgroundImage = null;
            this.btnQuery.HightLightBorderColor = SystemColors.ControlText;
            this.btnQuery.HightLightFont = new Font("宋体", 10.5F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(134)));
            this.btnQuery.HightLightForeColor = Color.FromArgb(33, 108, 175);
            this.btnQuery.Image = null;
            this.btnQuery.IsHightLight = false;
            this.btnQuery.IsLinearGradientBack = false;
            this.btnQuery.IsRoundCorner = false;
            this.btnQuery.LinearGradientFrontColor = Color.White;
            this.btnQuery.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnQuery.LinearGradientScale = 1F;
            this.btnQuery.Location = new Point(433, 3);
            this.btnQuery.Margin = new Padding(4, 3, 4, 3);
            this.btnQuery.MouseDownBackColor = Color.Transparent;
            this.btnQuery.MouseDownBackgroundImage = null;
            this.btnQuery.MouseDownFont = new Font("宋体", 10.5F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(134)));
            this.btnQuery.MouseDownForeColor = Color.FromArgb(33, 108, 175);
            this.btnQuery.MouseEnterBackgroundImage = null;
            this.btnQuery.Name = "btnQuery";
            this.btnQuery.Size = new Size(78, 39);
            this.btnQuery.TabIndex = 9;
            this.btnQuery.Text = "查询";
            this.btnQuery.TextImagePadding = 0;
            this.btnQuery.TextImageRelation = TextImageRelation.ImageAboveText;
            this.btnQuery.TextWrap = true;
            this.btnQuery.Title = "";
            this.btnQuery.TitleFont = new Font("宋体", 9F);
            this.btnQuery.ToolTips = "";
            this.btnQuery.VKCode = ((short)(0));
            this.btnQuery.Click += new EventHandler(this.btnQuery_Click);
            // 
            // panel3
            // 
            this.panel3.BackColor = Color.Transparent;
            this.panel3.Controls.Add(this.cmbStatus);
            this.panel3.Controls.Add(this.label2);
            this.panel3.Controls.Add(this.txtDays);
            this.panel3.Controls.Add(this.label1);
            this.panel3.Controls.Add(this.lblTime);
            this.panel3.Controls.Add(this.dtpStart);
            this.panel3.Dock = DockStyle.Left;
            this.panel3.Location = new Point(0, 3);
            this.panel3.Name = "panel3";
            this.panel3.Size = new Size(426, 39);
            this.panel3.TabIndex = 13;
            // 
            // cmbStatus
            // 
            this.cmbStatus.FormattingEnabled = true;
            this.cmbStatus.Location = new Point(351, 10);
            this.cmbStatus.Name = "cmbStatus";
            this.cmbStatus.Size = new Size(72, 20);
            this.cmbStatus.TabIndex = 10;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new Point(292, 13);
            this.label2.Name = "label2";
            this.label2.Size = new Size(53, 12);
            this.label2.TabIndex = 9;
            this.label2.Text = "积分状态";
            // 
            // txtDays
            // 
            this.txtDays.Location = new Point(248, 10);
            this.txtDays.Name = "txtDays";
            this.txtDays.Size = new Size(40, 21);
            this.txtDays.TabIndex = 8;
            this.txtDays.Text = "60";
            this.txtDays.KeyPress += new KeyPressEventHandler(this.txtDays_KeyPress);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new Point(169, 14);
            this.label1.Name = "label1";
            this.label1.Size = new Size(77, 12);
            this.label1.TabIndex = 6;
            this.label1.Text = "提前预警天数";
            // 
            // lblTime
            // 
            this.lblTime.AutoSize = true;
            this.lblTime.Location = new Point(6, 14);
            this.lblTime.Name = "lblTime";
            this.lblTime.Size = new Size(53, 12);
            this.lblTime.TabIndex = 6;
            this.lblTime.Text = "预警日期";
            // 
            // dtpStart
            // 
            this.dtpStart.CustomFormat = "yyyy-MM-dd";
            this.dtpStart.Format = DateTimePickerFormat.Custom;
            this.dtpStart.Location = new Point(65, 10);
            this.dtpStart.Name = "dtpStart";
            this.dtpStart.Size = new Size(99, 21);
            this.dtpStart.TabIndex = 7;
            // 
            // panel1
            // 
            this.panel1.BackColor = SystemColors.ControlLightLight;
            this.panel1.Controls.Add(this.panel3);
            this.panel1.Controls.Add(this.btnQuery);
            this.panel1.Dock = DockStyle.Top;
            this.panel1.Location = new Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Padding = new Padding(0, 3, 3, 3);
            this.panel1.Size = new Size(514, 45);
            this.panel1.TabIndex = 9;
            // 
            // UControlVIPPointValidate
            // 
            this.AutoScaleDimensions = new SizeF(6F, 12F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.dgvValidate);
            this.Controls.Add(this.panel1);
            this.Name = "UControlVIPPointValidate";
            this.Size = new Size(514, 179);
            ((System.ComponentModel.ISupportInitialize)(this.dgvValidate)).EndInit();
            this.panel3.ResumeLayout(false);
            this.panel3.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
