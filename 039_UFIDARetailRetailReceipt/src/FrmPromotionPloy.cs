/*
 * Two dialogs for browsing promotion schemes. FrmPromotionPloy fills its grid from the
 * PromotionPloy table when it loads, filtered by the caller's clause text. Double-clicking a row
 * opens FrmPromotionPloyDetail modally for that row's hidden ID. The detail dialog shows that ID's
 * header in a label and its PromotionPloyDetail rows in a grid, both queried with an @id
 * parameter.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 促销方案列表：按调用方给的条件（where 子句）列出促销方案，双击查看方案明细。
    /// </summary>
    public class FrmPromotionPloy : Form
    {
        private DataGridView dgvPloy;
        private Button btnClose;
        private readonly string whereClause;

        public FrmPromotionPloy(string whereClause)
        {
            // Null becomes empty so the query has no filter; any non-empty text lands between FROM
            // and ORDER BY, so it has to be a complete WHERE clause.
            this.whereClause = whereClause ?? string.Empty;
            InitializeComponent();
        }

        private void FrmPromotionPloy_Load(object sender, EventArgs e)
        {
            string sql = "SELECT fchrPromotionPloyID, fchrPromotionPloyCode AS 方案编码, fchrPromotionPloyName AS 方案名称, "
                + "fchrPromotionPloyTitle AS 活动主题, fdtmStartDate AS 开始日期, fdtmEndDate AS 结束日期, fchrMemo AS 备注 "
                + "FROM PromotionPloy WITH(NOLOCK) " + whereClause + " ORDER BY fchrPromotionPloyCode";
            dgvPloy.DataSource = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sql).Tables[0];
            // The ID column is selected without an alias, stays in the bound table for the
            // double-click handler, and is only hidden from view.
            dgvPloy.Columns["fchrPromotionPloyID"].Visible = false;
        }

        private void dgvPloy_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            // A double-click on the column header gives RowIndex -1 and opens nothing.
            if (e.RowIndex < 0)
            {
                return;
            }
            string ployID = Tools.GetStringColumnValue(dgvPloy.Rows[e.RowIndex].Cells["fchrPromotionPloyID"].Value);
            // The using block disposes the detail form once its modal ShowDialog returns.
            using (FrmPromotionPloyDetail detail = new FrmPromotionPloyDetail(ployID, EditMode.View))
            {
                detail.StartPosition = FormStartPosition.CenterParent;
                detail.ShowDialog(this);
            }
        }

        private void InitializeComponent()
        {
            this.dgvPloy = new DataGridView();
            this.btnClose = new Button();
            ((System.ComponentModel.ISupportInitialize)(this.dgvPloy)).BeginInit();
            this.SuspendLayout();
            this.dgvPloy.AllowUserToAddRows = false;
            this.dgvPloy.AllowUserToDeleteRows = false;
            this.dgvPloy.BackgroundColor = Color.White;
            this.dgvPloy.Dock = DockStyle.Fill;
            this.dgvPloy.ReadOnly = true;
            this.dgvPloy.RowHeadersVisible = false;
            this.dgvPloy.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.dgvPloy.Name = "dgvPloy";
            this.dgvPloy.CellDoubleClick += new DataGridViewCellEventHandler(this.dgvPloy_CellDoubleClick);
            this.btnClose.Dock = DockStyle.Bottom;
            this.btnClose.Height = 32;
            this.btnClose.Name = "btnClose";
            this.btnClose.Text = "关闭";
            this.btnClose.DialogResult = DialogResult.Cancel;
            this.CancelButton = this.btnClose;
            this.ClientSize = new Size(720, 420);
            this.Controls.Add(this.dgvPloy);
            this.Controls.Add(this.btnClose);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmPromotionPloy";
            this.ShowInTaskbar = false;
            this.Text = "促销方案";
            this.Load += new EventHandler(this.FrmPromotionPloy_Load);
            ((System.ComponentModel.ISupportInitialize)(this.dgvPloy)).EndInit();
            this.ResumeLayout(false);
        }
    }

    /// <summary>
    /// 促销方案明细：方案的表头与各促销方式（PromotionPloyDetail）。
    /// </summary>
    public class FrmPromotionPloyDetail : Form
    {
        private Label lblPloy;
        private DataGridView dgvDetail;
        private Button btnClose;
        private readonly string ployID;
        private readonly EditMode editMode;

        public FrmPromotionPloyDetail(string ployID, EditMode editMode)
        {
            this.ployID = ployID;
            this.editMode = editMode;
            InitializeComponent();
        }

        private void FrmPromotionPloyDetail_Load(object sender, EventArgs e)
        {
            SqlParameter id = new SqlParameter("@id", ployID);
            DataTable head = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                "SELECT fchrPromotionPloyCode, fchrPromotionPloyName, fdtmStartDate, fdtmEndDate FROM PromotionPloy WITH(NOLOCK) WHERE fchrPromotionPloyID=@id", id).Tables[0];
            // When no header row matches the ID, the label stays empty, but the detail grid is
            // still queried and bound.
            if (head.Rows.Count > 0)
            {
                DataRow row = head.Rows[0];
                // Code and name are separated by one space, then two spaces come before the start
                // and end dates, each formatted yyyy-MM-dd and joined by " ~ ".
                lblPloy.Text = string.Format("{0} {1}  {2:yyyy-MM-dd} ~ {3:yyyy-MM-dd}", row["fchrPromotionPloyCode"], row["fchrPromotionPloyName"],
                    row["fdtmStartDate"], row["fdtmEndDate"]);
            }
            dgvDetail.DataSource = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                "SELECT fchrPromotionUnitName AS 促销方式, fchrItemRangeSQLText AS 商品范围, fchrWeekDays AS 执行星期 "
                + "FROM PromotionPloyDetail WITH(NOLOCK) WHERE fchrPromotionPloyID=@id ORDER BY ftinOrder",
                new SqlParameter("@id", ployID)).Tables[0];
            // Set after binding, so the grid becomes read-only only in View mode, which is the
            // mode the list form passes.
            dgvDetail.ReadOnly = editMode == EditMode.View;
        }

        private void InitializeComponent()
        {
            this.lblPloy = new Label();
            this.dgvDetail = new DataGridView();
            this.btnClose = new Button();
            ((System.ComponentModel.ISupportInitialize)(this.dgvDetail)).BeginInit();
            this.SuspendLayout();
            this.lblPloy.Dock = DockStyle.Top;
            this.lblPloy.Height = 28;
            this.lblPloy.TextAlign = ContentAlignment.MiddleLeft;
            this.lblPloy.Name = "lblPloy";
            this.dgvDetail.AllowUserToAddRows = false;
            this.dgvDetail.AllowUserToDeleteRows = false;
            this.dgvDetail.BackgroundColor = Color.White;
            this.dgvDetail.Dock = DockStyle.Fill;
            this.dgvDetail.RowHeadersVisible = false;
            this.dgvDetail.Name = "dgvDetail";
            this.btnClose.Dock = DockStyle.Bottom;
            this.btnClose.Height = 32;
            this.btnClose.Name = "btnClose";
            this.btnClose.Text = "关闭";
            this.btnClose.DialogResult = DialogResult.Cancel;
            this.CancelButton = this.btnClose;
            this.ClientSize = new Size(640, 360);
            this.Controls.Add(this.dgvDetail);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.lblPloy);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmPromotionPloyDetail";
            this.ShowInTaskbar = false;
            this.Text = "促销方案明细";
            this.Load += new EventHandler(this.FrmPromotionPloyDetail_Load);
            ((System.ComponentModel.ISupportInitialize)(this.dgvDetail)).EndInit();
            this.ResumeLayout(false);
        }
    }
}
