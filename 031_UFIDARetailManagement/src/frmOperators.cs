/*
 * Lists the Operator table in a read-only grid and lets the user refresh, add, edit, view or
 * delete operators. LoadData runs one SQL query, stores the result in dtOperator and binds it to
 * the grid. The query's wording for the source column depends on the UI culture setting. Add, edit
 * and view open frmEditOperator with a DataRow and reload the list only when that dialog returns
 * OK. Delete removes the operator and its Authority rows in one transaction and reloads on
 * success. Edit, view and delete act on the row at the form's BindingContext position for
 * dtOperator.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Components;
using System.Text;


namespace UFIDA.Retail.Management
{
    /// <summary>
    /// Implements IDataWindow so a host window can read the title, icon and description, and ask
    /// whether the form may close.
    /// </summary>
    public class frmOperators : System.Windows.Forms.Form, IDataWindow
    {
        private System.ComponentModel.Container components;

        /// <summary>
        /// 内容部分
        /// </summary>
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.DataGrid dgData;
        private System.Windows.Forms.Button btnDel;
        private System.Windows.Forms.Button btnRefresh;
        private System.Windows.Forms.Button btnEdit;
        private System.Windows.Forms.Button btnAdd;
        private System.Windows.Forms.DataGridTableStyle dataGridTableStyle1;
        private System.Windows.Forms.DataGridTextBoxColumn dataGridTextBoxColumn_Name;
        private System.Windows.Forms.DataGridTextBoxColumn dataGridTextBoxColumn_LoginName;
        private System.Windows.Forms.DataGridTextBoxColumn dataGridTextBoxColumn_Expired;
        private System.Windows.Forms.DataGridBoolColumn dataGridBoolColumn_EnableOper;
        private System.Windows.Forms.DataGridTextBoxColumn dataGridTextBoxColumn_DiscountRatio;
        private System.Windows.Forms.DataGridTextBoxColumn dataGridTextBoxColumn_DiscountSum;
        private System.Windows.Forms.DataGridBoolColumn dataGridBoolColumn_Valid;
        private System.Windows.Forms.DataGridTextBoxColumn dataGridTextBoxColumn_Days;
        private System.Windows.Forms.DataGridTextBoxColumn dataGridTextBoxColumn_DiscountRatioHighLimit;
        private System.Windows.Forms.Button btnView;
        private System.Windows.Forms.DataGridTextBoxColumn dataGridTextBoxColumn_Source;
        private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
        /// <summary>
        /// Stays null until a load succeeds; every button handler checks it before use.
        /// </summary>
        private DataTable dtOperator;

        public frmOperators()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            ApplyUIText();
            // Replaces the designer's money format with the system setting, and NullText renders a
            // null sum as zero in that same format.
            this.dataGridTextBoxColumn_DiscountSum.Format = SysPara.FormatMoney();
            this.dataGridTextBoxColumn_DiscountSum.NullText = new decimal(0).ToString(SysPara.FormatMoney());

            // Disables the edit box of every column whose type is exactly DataGridTextBoxColumn,
            // so clicking a cell cannot open it for typing; the check box columns are left as they
            // are.
            if (this.dgData.TableStyles.Count > 0)
            {
                DataGridTableStyle ts = this.dgData.TableStyles[0];
                foreach (DataGridColumnStyle cs in ts.GridColumnStyles)
                {
                    if (cs.GetType().Equals(typeof(DataGridTextBoxColumn)))
                    {
                        ((DataGridTextBoxColumn)cs).TextBox.Enabled = false;
                    }
                }
            }
            //加载数据
            LoadData();
            // Mono's check box column draws the first row from an edit state that it sets only when the
            // current cell has entered the column, so the shown list's current cell passes once through
            // both check box columns.
            this.Load += delegate
            {
                // Needs row 0 to exist; indexes 2 and 3 are the EnableOper and Valid check box
                // columns in the table style's order, and the last assignment returns the current
                // cell to the first column.
                if (this.dtOperator != null && this.dtOperator.Rows.Count > 0)
                {
                    this.dgData.CurrentCell = new DataGridCell(0, 2);
                    this.dgData.CurrentCell = new DataGridCell(0, 3);
                    this.dgData.CurrentCell = new DataGridCell(0, 0);
                }
            };
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }
        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmOperators));
            this.btnDel = new System.Windows.Forms.Button();
            this.btnRefresh = new System.Windows.Forms.Button();
            this.btnEdit = new System.Windows.Forms.Button();
            this.btnAdd = new System.Windows.Forms.Button();
            this.panel1 = new System.Windows.Forms.Panel();
            this.dgData = new System.Windows.Forms.DataGrid();
            this.dataGridTableStyle1 = new System.Windows.Forms.DataGridTableStyle();
            this.dataGridTextBoxColumn_Name = new System.Windows.Forms.DataGridTextBoxColumn();
            this.dataGridTextBoxColumn_LoginName = new System.Windows.Forms.DataGridTextBoxColumn();
            this.dataGridBoolColumn_EnableOper = new System.Windows.Forms.DataGridBoolColumn();
            this.dataGridBoolColumn_Valid = new System.Windows.Forms.DataGridBoolColumn();
            this.dataGridTextBoxColumn_Expired = new System.Windows.Forms.DataGridTextBoxColumn();
            this.dataGridTextBoxColumn_Days = new System.Windows.Forms.DataGridTextBoxColumn();
            this.dataGridTextBoxColumn_DiscountRatio = new System.Windows.Forms.DataGridTextBoxColumn();
            this.dataGridTextBoxColumn_DiscountRatioHighLimit = new System.Windows.Forms.DataGridTextBoxColumn();
            this.dataGridTextBoxColumn_DiscountSum = new System.Windows.Forms.DataGridTextBoxColumn();
            this.dataGridTextBoxColumn_Source = new System.Windows.Forms.DataGridTextBoxColumn();
            this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
            this.btnView = new System.Windows.Forms.Button();
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgData)).BeginInit();
            this.flowLayoutPanel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnDel
            // 
            this.btnDel.AutoSize = true;
            this.btnDel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnDel.Image = ((System.Drawing.Image)(resources.GetObject("btnDel.Image")));
            this.btnDel.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnDel.Location = new System.Drawing.Point(347, 3);
            this.btnDel.Name = "btnDel";
            this.btnDel.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnDel.Size = new System.Drawing.Size(80, 28);
            this.btnDel.TabIndex = 2;
            this.btnDel.Tag = "del";
            this.btnDel.Text = "删除(&D)";
            this.btnDel.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnDel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnDel.Click += new System.EventHandler(this.btnDel_Click);
            // 
            // btnRefresh
            // 
            this.btnRefresh.AutoSize = true;
            this.btnRefresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnRefresh.Image = ((System.Drawing.Image)(resources.GetObject("btnRefresh.Image")));
            this.btnRefresh.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnRefresh.Location = new System.Drawing.Point(3, 3);
            this.btnRefresh.Name = "btnRefresh";
            this.btnRefresh.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnRefresh.Size = new System.Drawing.Size(80, 28);
            this.btnRefresh.TabIndex = 3;
            this.btnRefresh.Tag = "refresh";
            this.btnRefresh.Text = "刷新(&R)";
            this.btnRefresh.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnRefresh.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnRefresh.Click += new System.EventHandler(this.btnRefresh_Click);
            // 
            // btnEdit
            // 
            this.btnEdit.AutoSize = true;
            this.btnEdit.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnEdit.Image = ((System.Drawing.Image)(resources.GetObject("btnEdit.Image")));
            this.btnEdit.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnEdit.Location = new System.Drawing.Point(175, 3);
            this.btnEdit.Name = "btnEdit";
            this.btnEdit.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnEdit.Size = new System.Drawing.Size(80, 28);
            this.btnEdit.TabIndex = 1;
            this.btnEdit.Tag = "edit";
            this.btnEdit.Text = "修改(&E)";
            this.btnEdit.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnEdit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnEdit.Click += new System.EventHandler(this.btnEdit_Click);
            // 
            // btnAdd
            // 
            this.btnAdd.AutoSize = true;
            this.btnAdd.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnAdd.Image = ((System.Drawing.Image)(resources.GetObject("btnAdd.Image")));
            this.btnAdd.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnAdd.Location = new System.Drawing.Point(89, 3);
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnAdd.Size = new System.Drawing.Size(80, 28);
            this.btnAdd.TabIndex = 0;
            this.btnAdd.Tag = "add";
            this.btnAdd.Text = "增加(&A)";
            this.btnAdd.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnAdd.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.dgData);
            this.panel1.Controls.Add(this.flowLayoutPanel1);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel1.Location = new System.Drawing.Point(3, 3);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(543, 350);
            this.panel1.TabIndex = 1;
            // 
            // dgData
            // 
            this.dgData.CaptionVisible = false;
            this.dgData.DataMember = "";
            this.dgData.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dgData.HeaderForeColor = System.Drawing.SystemColors.ControlText;
            this.dgData.Location = new System.Drawing.Point(0, 39);
            this.dgData.Name = "dgData";
            this.dgData.ParentRowsVisible = false;
            this.dgData.ReadOnly = true;
            this.dgData.Size = new System.Drawing.Size(543, 311);
            this.dgData.TabIndex = 4;
            this.dgData.TableStyles.AddRange(new System.Windows.Forms.DataGridTableStyle[] {
            this.dataGridTableStyle1});
            this.dgData.DoubleClick += new System.EventHandler(this.dgData_DoubleClick);
            // 
            // dataGridTableStyle1
            // 
            this.dataGridTableStyle1.AllowSorting = false;
            this.dataGridTableStyle1.DataGrid = this.dgData;
            this.dataGridTableStyle1.GridColumnStyles.AddRange(new System.Windows.Forms.DataGridColumnStyle[] {
            this.dataGridTextBoxColumn_Name,
            this.dataGridTextBoxColumn_LoginName,
            this.dataGridBoolColumn_EnableOper,
            this.dataGridBoolColumn_Valid,
            this.dataGridTextBoxColumn_Expired,
            this.dataGridTextBoxColumn_Days,
            this.dataGridTextBoxColumn_DiscountRatio,
            this.dataGridTextBoxColumn_DiscountRatioHighLimit,
            this.dataGridTextBoxColumn_DiscountSum,
            this.dataGridTextBoxColumn_Source});
            this.dataGridTableStyle1.HeaderForeColor = System.Drawing.SystemColors.ControlText;
            this.dataGridTableStyle1.MappingName = "OperatorTable";
            this.dataGridTableStyle1.ReadOnly = true;
            // 
            // dataGridTextBoxColumn_Name
            // 
            this.dataGridTextBoxColumn_Name.Format = "";
            this.dataGridTextBoxColumn_Name.FormatInfo = null;
            this.dataGridTextBoxColumn_Name.HeaderText = "操作员名称";
            this.dataGridTextBoxColumn_Name.MappingName = "fchrName";
            this.dataGridTextBoxColumn_Name.NullText = "";
            this.dataGridTextBoxColumn_Name.ReadOnly = true;
            this.dataGridTextBoxColumn_Name.Width = 75;
            // 
            // dataGridTextBoxColumn_LoginName
            // 
            this.dataGridTextBoxColumn_LoginName.Format = "";
            this.dataGridTextBoxColumn_LoginName.FormatInfo = null;
            this.dataGridTextBoxColumn_LoginName.HeaderText = "登录名称";
            this.dataGridTextBoxColumn_LoginName.MappingName = "fchrLoginName";
            this.dataGridTextBoxColumn_LoginName.NullText = "";
            this.dataGridTextBoxColumn_LoginName.ReadOnly = true;
            this.dataGridTextBoxColumn_LoginName.Width = 75;
            // 
            // dataGridBoolColumn_EnableOper
            // 
            this.dataGridBoolColumn_EnableOper.Alignment = System.Windows.Forms.HorizontalAlignment.Center;
            this.dataGridBoolColumn_EnableOper.HeaderText = "是否启用";
            this.dataGridBoolColumn_EnableOper.MappingName = "fbitEnableOper";
            this.dataGridBoolColumn_EnableOper.NullValue = null;
            this.dataGridBoolColumn_EnableOper.ReadOnly = true;
            this.dataGridBoolColumn_EnableOper.Width = 70;
            // 
            // dataGridBoolColumn_Valid
            // 
            this.dataGridBoolColumn_Valid.Alignment = System.Windows.Forms.HorizontalAlignment.Center;
            this.dataGridBoolColumn_Valid.HeaderText = "密码永久有效";
            this.dataGridBoolColumn_Valid.MappingName = "fbitValid";
            this.dataGridBoolColumn_Valid.ReadOnly = true;
            this.dataGridBoolColumn_Valid.Width = 85;
            // 
            // dataGridTextBoxColumn_Expired
            // 
            this.dataGridTextBoxColumn_Expired.Alignment = System.Windows.Forms.HorizontalAlignment.Right;
            this.dataGridTextBoxColumn_Expired.Format = "";
            this.dataGridTextBoxColumn_Expired.FormatInfo = null;
            this.dataGridTextBoxColumn_Expired.MappingName = "fintExpired";
            this.dataGridTextBoxColumn_Expired.NullText = "";
            this.dataGridTextBoxColumn_Expired.ReadOnly = true;
            this.dataGridTextBoxColumn_Expired.Width = 0;
            // 
            // dataGridTextBoxColumn_Days
            // 
            this.dataGridTextBoxColumn_Days.Alignment = System.Windows.Forms.HorizontalAlignment.Right;
            this.dataGridTextBoxColumn_Days.Format = "";
            this.dataGridTextBoxColumn_Days.FormatInfo = null;
            this.dataGridTextBoxColumn_Days.HeaderText = "密码有效期";
            this.dataGridTextBoxColumn_Days.MappingName = "fintDays";
            this.dataGridTextBoxColumn_Days.NullText = "";
            this.dataGridTextBoxColumn_Days.ReadOnly = true;
            this.dataGridTextBoxColumn_Days.Width = 90;
            // 
            // dataGridTextBoxColumn_DiscountRatio
            // 
            this.dataGridTextBoxColumn_DiscountRatio.Alignment = System.Windows.Forms.HorizontalAlignment.Right;
            this.dataGridTextBoxColumn_DiscountRatio.Format = "0.00";
            this.dataGridTextBoxColumn_DiscountRatio.FormatInfo = null;
            this.dataGridTextBoxColumn_DiscountRatio.HeaderText = "现场折扣率下限(%)";
            this.dataGridTextBoxColumn_DiscountRatio.MappingName = "fintDiscountRatio";
            this.dataGridTextBoxColumn_DiscountRatio.NullText = "0.00";
            this.dataGridTextBoxColumn_DiscountRatio.ReadOnly = true;
            this.dataGridTextBoxColumn_DiscountRatio.Width = 120;
            // 
            // dataGridTextBoxColumn_DiscountRatioHighLimit
            // 
            this.dataGridTextBoxColumn_DiscountRatioHighLimit.Alignment = System.Windows.Forms.HorizontalAlignment.Right;
            this.dataGridTextBoxColumn_DiscountRatioHighLimit.Format = "";
            this.dataGridTextBoxColumn_DiscountRatioHighLimit.FormatInfo = null;
            this.dataGridTextBoxColumn_DiscountRatioHighLimit.HeaderText = "现场折扣率上限(%)";
            this.dataGridTextBoxColumn_DiscountRatioHighLimit.MappingName = "fintDiscountRatioHighLimit";
            this.dataGridTextBoxColumn_DiscountRatioHighLimit.NullText = "0.00";
            this.dataGridTextBoxColumn_DiscountRatioHighLimit.Width = 120;
            // 
            // dataGridTextBoxColumn_DiscountSum
            // 
            this.dataGridTextBoxColumn_DiscountSum.Alignment = System.Windows.Forms.HorizontalAlignment.Right;
            this.dataGridTextBoxColumn_DiscountSum.Format = "###0.00元";
            this.dataGridTextBoxColumn_DiscountSum.FormatInfo = null;
            this.dataGridTextBoxColumn_DiscountSum.HeaderText = "现场折扣额上限";
            this.dataGridTextBoxColumn_DiscountSum.MappingName = "fintDiscountSum";
            this.dataGridTextBoxColumn_DiscountSum.NullText = "0.00";
            this.dataGridTextBoxColumn_DiscountSum.ReadOnly = true;
            this.dataGridTextBoxColumn_DiscountSum.Width = 110;
            // 
            // dataGridTextBoxColumn_Source
            // 
            this.dataGridTextBoxColumn_Source.Format = "";
            this.dataGridTextBoxColumn_Source.FormatInfo = null;
            this.dataGridTextBoxColumn_Source.HeaderText = "数据来源";
            this.dataGridTextBoxColumn_Source.MappingName = "Source";
            this.dataGridTextBoxColumn_Source.NullText = "";
            this.dataGridTextBoxColumn_Source.Width = 75;
            // 
            // flowLayoutPanel1
            // 
            this.flowLayoutPanel1.Controls.Add(this.btnRefresh);
            this.flowLayoutPanel1.Controls.Add(this.btnAdd);
            this.flowLayoutPanel1.Controls.Add(this.btnEdit);
            this.flowLayoutPanel1.Controls.Add(this.btnView);
            this.flowLayoutPanel1.Controls.Add(this.btnDel);
            this.flowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top;
            this.flowLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            this.flowLayoutPanel1.Name = "flowLayoutPanel1";
            this.flowLayoutPanel1.Size = new System.Drawing.Size(543, 39);
            this.flowLayoutPanel1.TabIndex = 1;
            // 
            // btnView
            // 
            this.btnView.AutoSize = true;
            this.btnView.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnView.Image = ((System.Drawing.Image)(resources.GetObject("btnView.Image")));
            this.btnView.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnView.Location = new System.Drawing.Point(261, 3);
            this.btnView.Name = "btnView";
            this.btnView.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnView.Size = new System.Drawing.Size(80, 28);
            this.btnView.TabIndex = 2;
            this.btnView.Tag = "view";
            this.btnView.Text = "查看(&V)";
            this.btnView.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnView.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnView.Click += new System.EventHandler(this.btnView_Click);
            // 
            // frmOperators
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(549, 356);
            this.Controls.Add(this.panel1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "frmOperators";
            this.Padding = new System.Windows.Forms.Padding(3);
            this.Text = "操作员管理";
            this.panel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgData)).EndInit();
            this.flowLayoutPanel1.ResumeLayout(false);
            this.flowLayoutPanel1.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        #region IDataWindow interface
        /// <summary>
        /// Returns the form caption that ApplyUIText sets from resources.
        /// </summary>
        public string Title
        {
            get
            {
                return this.Text;
            }
        }
        /// <summary>
        /// The form holds no unsaved edits, so closing is never refused.
        /// </summary>
        public bool CanClose()
        {
            return true;
        }
        public string Description
        {
            get
            {
                return null;
            }
        }

        public System.Drawing.Icon WindowIcon
        {
            get
            {
                return this.Icon;
            }
        }
        #endregion

        //加载数据并绑定
        private bool LoadData()
        {
            string conn = Tools.GetStringSysPara("SysConn");
            // Derived columns: fbitEnableOper is 1 only when fbitEnabled is 1. fintDays copies
            // fintExpired only when it is positive, so the grid shows a blank otherwise. fbitValid
            // is 0 when fintExpired is 0 or more and 1 when it is negative or NULL. For example,
            // 30 gives days 30 with valid false, 0 gives a blank with valid false, and -1 gives a
            // blank with valid true. A NULL or 0 fintSource gets the store-entry label.
            string sql = "SELECT *,fbitEnableOper=CASE WHEN fbitEnabled=1 THEN CAST(1 AS bit) ELSE CAST(0 AS bit) END, fintDays = CASE WHEN fintExpired > 0 THEN fintExpired ELSE NULL END,fbitValid = CASE WHEN fintExpired >= 0 THEN CAST(0 AS bit) ELSE CAST(1 AS bit) END, case when isnull(fintSource, 0)=0 then '门店录入' else '后台下发' end as Source FROM Operator ORDER BY fchrLoginName";
            // The three queries differ only in the Source labels, and any other culture gets the
            // first query, so a change to one query must be made to all three.
            if (SysPara.GetString("UICultureName") == "zh-TW")
            {
                sql = "SELECT *,fbitEnableOper=CASE WHEN fbitEnabled=1 THEN CAST(1 AS bit) ELSE CAST(0 AS bit) END, fintDays = CASE WHEN fintExpired > 0 THEN fintExpired ELSE NULL END,fbitValid = CASE WHEN fintExpired >= 0 THEN CAST(0 AS bit) ELSE CAST(1 AS bit) END, case when isnull(fintSource, 0)=0 then '門店錄入' else '後臺下發' end as Source FROM Operator ORDER BY fchrLoginName";
            }
            else if (SysPara.GetString("UICultureName") == "en-US")
            {
                sql = "SELECT *,fbitEnableOper=CASE WHEN fbitEnabled=1 THEN CAST(1 AS bit) ELSE CAST(0 AS bit) END, fintDays = CASE WHEN fintExpired > 0 THEN fintExpired ELSE NULL END,fbitValid = CASE WHEN fintExpired >= 0 THEN CAST(0 AS bit) ELSE CAST(1 AS bit) END, case when isnull(fintSource, 0)=0 then 'Store Client Entry' else 'Distribute by Background System' end as Source FROM Operator ORDER BY fchrLoginName";
            }
            try
            {
                dtOperator = SqlAccess.ExecuteDataTable(conn, sql);
                // The name must equal the table style's MappingName, "OperatorTable", or the grid
                // will not apply the styled columns.
                dtOperator.TableName = "OperatorTable";
                this.dgData.DataSource = this.dtOperator;
                return true;
            }
            catch (Exception exp)
            {
                // On failure the grid is unbound and the error is logged and shown. The callers
                // ignore the false result.
                this.dgData.DataSource = null;
                Logger.WriteLine(exp.Message);
                RetailMessageBox.ShowError(UFIDA_Retail_Management.RES_STR_INFO_0062);
                return false;
            }
        }

        /// <summary>
        /// A double-click goes through the Edit button, including its check on the SYSTEM operator.
        /// </summary>
        private void dgData_DoubleClick(object sender, System.EventArgs e)
        {
            this.btnEdit.PerformClick();
        }

        //增加操作员
        private void btnAdd_Click(object sender, System.EventArgs e)
        {
            // Adding only needs a loaded table, which may be empty; edit, view and delete need at
            // least one row.
            if (dtOperator == null)
            {
                StatusBarManager.ShowStatusText(UFIDA_Retail_Management.RES_STR_INFO_0101, 1);
                return;
            }
            // When the OperatorManaged setting is on, adding and deleting are refused here;
            // editing is not checked against it.
            bool bManaged = SysPara.GetBoolean("OperatorManaged");
            if (bManaged)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0063);
                return;
            }

            //新建DATAROW
            DataRow dr = dtOperator.NewRow();
			// Passes this literal text where ShowOperatorDetail passes "EDIT" or "VIEW".
			frmEditOperator frm = new frmEditOperator("新建操作员", ref dr);
            if ((DialogResult.OK == frm.ShowDialog(this)))
            {
                LoadData();
            }
        }

        //编辑操作员详细资料
        private void btnEdit_Click(object sender, System.EventArgs e)
        {	
            ShowOperatorDetail("EDIT");
        }

        //显示操作员明细资料
        private void ShowOperatorDetail(string mode)
        {
            if (this.dtOperator == null || this.dtOperator.Rows.Count<=0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0064);
                return;
            }
            // Sorting is turned off in the table style, so the binding position should be the same
            // as the index into Rows.
            DataRow dr = dtOperator.Rows[this.BindingContext[dtOperator].Position];
            if (dr == null)
            {
                return;
            }
            // Only an operator whose own name parameter is "SYSTEM" may edit the SYSTEM login;
            // anyone may view it.
            if (dr["fchrLoginName"].ToString().Equals("SYSTEM") && Tools.GetStringSysPara("操作员名称") != "SYSTEM" && mode == "EDIT")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0065);
                return;
            }
			frmEditOperator frm = new frmEditOperator(mode, ref dr);
            // Reloads the list only on OK, so a cancelled dialog leaves the grid as it was.
            if ((DialogResult.OK == frm.ShowDialog()))
            {
                LoadData();
            }
        }

        //删除操作员
        private void btnDel_Click(object sender, System.EventArgs e)
        {
            if (this.dtOperator == null || this.dtOperator.Rows.Count <= 0)
            {
                StatusBarManager.ShowStatusText(UFIDA_Retail_Management.RES_STR_INFO_0101, 1);
                return;
            }
            bool bManaged = SysPara.GetBoolean("OperatorManaged");
            if (bManaged)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0066);
                return;
            }

            DataRow dr = dtOperator.Rows[this.BindingContext[dtOperator].Position];
            if (dr == null)
            {
                return;
            }
            // The SYSTEM login can never be deleted, whatever the current operator is.
            if (dr["fchrLoginName"].ToString().Equals("SYSTEM"))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_Management.RES_STR_INFO_0067);
                return;
            }

            // The confirmation shows the operator's display name, not the login name.
            if (DialogResult.OK != RetailMessageBox.ShowConfirm(string.Format(UFIDA_Retail_Management.RES_STR_INFO_0068, dr["fchrName"].ToString())))
            {
                return;
            }
            
            // Both start as null so the catch and finally blocks can tell how far the setup got
            // before a failure.
            SqlConnection cnn = null;
            IDbTransaction trans = null;
			CursorHelper.SetCursorWaiting();
            bool ret = false;
            try
            {
                string conn = SysPara.GetString("SysConn");
                cnn = new SqlConnection(conn);
                SqlAccess.Open(cnn);
                trans = SqlAccess.BeginTransaction(cnn);

                // Doubles single quotes because the id is concatenated into SQL literals; for
                // example O'B becomes O''B.
                string id = dr["fchrId"].ToString().Replace("'", "''");
                //删除操作员
                SqlAccess.ExecuteNonQuery(trans, CommandType.Text, "delete operator where fchrId='" + id + "'");
                //删除权限
                SqlAccess.ExecuteNonQuery(trans, CommandType.Text, "delete Authority where fchrId='" + id + "'");
                // The two deletes commit together, so an operator is never left without its
                // authority rows removed, or the reverse.
                trans.Commit();
                ret = true;
            }
            catch (Exception exp)
            {
                // Rolls back only if the transaction was actually started; a failure while opening
                // leaves trans null.
                if(trans != null) trans.Rollback();
                Logger.WriteLine(exp.Message);
                RetailMessageBox.ShowError(UFIDA_Retail_Management.RES_STR_INFO_0069);
            }
            finally
            {
                // Closes the connection and restores the cursor on both the success and failure
                // paths.
                if (cnn != null) SqlAccess.Close(cnn);
				CursorHelper.RestoreCursor();
            }
            if (ret)
            {
                // The row still holds its values because only the database was changed, so the
                // name can be read after the delete.
                StatusBarManager.ShowStatusText(String.Format(UFIDA_Retail_Management.RES_STR_INFO_0106, dr["fchrName"]), 0);
            }
            else
            {
                StatusBarManager.ShowStatusText(string.Format(UFIDA_Retail_Management.RES_STR_INFO_0070, dr["fchrName"]), 2);
            }
            if (ret)
            {
                // Reloads only after a successful delete, so the removed operator leaves the grid;
                // after a failure the list is not reloaded.
                LoadData();
            }
        }

        private void btnRefresh_Click(object sender, System.EventArgs e)
        {
            LoadData();
        }

        private void btnView_Click(object sender, System.EventArgs e)
        {
            ShowOperatorDetail("VIEW");
        }

        /// <summary>
        /// Called from the constructor after InitializeComponent, so the designer's Chinese texts
        /// are replaced before the form is shown. The hidden zero-width Expired column gets no
        /// header.
        /// </summary>
        private void ApplyUIText()
        {
			this.btnDel.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_btnDel_Text;
			this.btnRefresh.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_btnRefresh_Text;
			this.btnEdit.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_btnEdit_Text;
			this.btnAdd.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_btnAdd_Text;
			this.dataGridTextBoxColumn_Name.HeaderText = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_Name_HeaderText;
			this.dataGridTextBoxColumn_LoginName.HeaderText = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_LoginName_HeaderText;
			this.dataGridBoolColumn_EnableOper.HeaderText = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_dataGridBoolColumn_EnableOper_HeaderText;
			this.dataGridBoolColumn_Valid.HeaderText = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_dataGridBoolColumn_Valid_HeaderText;
			this.dataGridTextBoxColumn_Days.HeaderText = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_Days_HeaderText;
			this.dataGridTextBoxColumn_DiscountRatio.HeaderText = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_DiscountRatio_HeaderText;
			this.dataGridTextBoxColumn_DiscountRatioHighLimit.HeaderText = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_DiscountRatioHighLimit_HeaderText;
			this.dataGridTextBoxColumn_DiscountSum.HeaderText = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_DiscountSum_HeaderText;
			this.btnView.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_btnView_Text;
			this.dataGridTextBoxColumn_Source.HeaderText = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_Source_HeaderText;
			this.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmOperators_Text;
        }
    }
}
