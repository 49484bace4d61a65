/*
 * A modal dialog picks a pickup scheme for a coupon number. Enter or the query button calls
 * QueryGroups, which refuses an empty number or one already on the bill. It then asks the online
 * service for schemes and keeps only those also present in the local ChangeGroup table. A single
 * match is chosen at once. Otherwise the grid lists the matches, and OK or a double-click chooses
 * the current row. Choose sets fchrGroupID and closes with OK, while fchrChangeNo is set by a
 * successful query.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// 提货单的提货券号录入：按券号向零售管理端查询提货方案，一个方案直接选定，多个方案列出供选择；
    /// 选定的方案ID和券号由 fchrGroupID、fchrChangeNo 返回。
    /// </summary>
    public class FrmChangeNoInput : Form
    {
        private TextBox txtChangeNo;
        private Button btnQuery;
        private DataGridView dgvGroup;
        private Button btnOK;
        private Button btnCancel;

        /// <summary>
        /// The voucher date is sent with the online query; the detail table is used to refuse a
        /// number already on the bill.
        /// </summary>
        private readonly DateTime vouchDate;
        private readonly DataTable dtDetail;

        /// <summary>提货方案ID</summary>
        public string fchrGroupID = string.Empty;

        /// <summary>提货券号</summary>
        public string fchrChangeNo = string.Empty;

        public FrmChangeNoInput(DateTime fdtmDate, DataTable detail)
        {
            vouchDate = fdtmDate;
            dtDetail = detail;
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            Label lblChangeNo = new Label();
            txtChangeNo = new TextBox();
            btnQuery = new Button();
            dgvGroup = new DataGridView();
            btnOK = new Button();
            btnCancel = new Button();
            lblChangeNo.Text = "提货券号:";
            lblChangeNo.Location = new Point(12, 15);
            lblChangeNo.Size = new Size(70, 20);
            txtChangeNo.Location = new Point(85, 12);
            txtChangeNo.Size = new Size(260, 21);
            txtChangeNo.KeyDown += new KeyEventHandler(txtChangeNo_KeyDown);
            btnQuery.Text = "查询(&S)";
            btnQuery.Location = new Point(355, 10);
            btnQuery.Click += new EventHandler(btnQuery_Click);
            dgvGroup.Location = new Point(12, 45);
            dgvGroup.Size = new Size(420, 180);
            dgvGroup.ReadOnly = true;
            dgvGroup.AllowUserToAddRows = false;
            dgvGroup.MultiSelect = false;
            dgvGroup.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            dgvGroup.CellDoubleClick += new DataGridViewCellEventHandler(dgvGroup_CellDoubleClick);
            btnOK.Text = "确定(&O)";
            btnOK.Location = new Point(276, 235);
            btnOK.Click += new EventHandler(btnOK_Click);
            btnCancel.Text = "取消(&C)";
            btnCancel.Location = new Point(357, 235);
            btnCancel.DialogResult = DialogResult.Cancel;
            ClientSize = new Size(444, 270);
            Controls.AddRange(new Control[] { lblChangeNo, txtChangeNo, btnQuery, dgvGroup, btnOK, btnCancel });
            AcceptButton = btnQuery;
            CancelButton = btnCancel;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Name = "FrmChangeNoInput";
            Text = "提货券号录入";
        }

        private void txtChangeNo_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter in the number box runs the same query as the button.
            if (e.KeyCode == Keys.Return)
            {
                e.SuppressKeyPress = true;
                btnQuery_Click(sender, e);
            }
        }

        private void btnQuery_Click(object sender, EventArgs e)
        {
            DataTable groups = QueryGroups(txtChangeNo.Text.Trim());
            dgvGroup.DataSource = groups;
            // Exactly one scheme closes the dialog at once. A null result clears the grid and
            // leaves the dialog open, and several rows wait for a choice.
            if (groups != null && groups.Rows.Count == 1)
            {
                Choose(groups.Rows[0]);
            }
        }

        private void dgvGroup_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            btnOK_Click(sender, e);
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // Before any successful query the grid has no current row, so OK only warns.
            DataRowView row = dgvGroup.CurrentRow == null ? null : dgvGroup.CurrentRow.DataBoundItem as DataRowView;
            if (row == null)
            {
                RetailMessageBox.ShowWarning(this, "请先查询提货券号！");
                return;
            }
            Choose(row.Row);
        }

        /// <summary>
        /// 券号对应的提货方案（本店已下载的），券号已在表体中或查询失败时为 null
        /// </summary>
        private DataTable QueryGroups(string changeNo)
        {
            if (changeNo.Length == 0)
            {
                RetailMessageBox.ShowWarning(this, "请输入提货券号！");
                return null;
            }
            // The duplicate check runs against the bill's detail lines; single quotes are doubled
            // so a number containing one still forms a valid filter.
            if (dtDetail != null && dtDetail.Columns.Contains("fchrChangeNo")
                && dtDetail.Select("fchrChangeNo='" + changeNo.Replace("'", "''") + "'").Length > 0)
            {
                RetailMessageBox.ShowWarning(this, string.Format("无法重复添加同一个提货券号{0}！", changeNo));
                return null;
            }
            string error = string.Empty;
            DataSet ds = ChangeNoOnlineOperator.OnlineQueryGroup(SysPara.GetString("StoreId"), vouchDate, changeNo, ref error);
            // Any error text from the online query stops here with that text as the warning.
            if (error != string.Empty)
            {
                RetailMessageBox.ShowWarning(this, error);
                return null;
            }
            DataTable result = new DataTable();
            result.Columns.Add("fchrGroupID");
            result.Columns.Add("方案编码");
            result.Columns.Add("方案名称");
            if (ds != null && ds.Tables.Count > 0)
            {
                foreach (DataRow remote in ds.Tables[0].Rows)
                {
                    // Each remote scheme is looked up locally, and schemes with no local row are
                    // dropped.
                    DataSet local = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                        "select fchrGroupCode,fchrGroupName from ChangeGroup where fchrGroupID=@GroupID",
                        new System.Data.SqlClient.SqlParameter("@GroupID", Tools.GetStringColumnValue(remote["fchrGroupID"])));
                    if (local.Tables[0].Rows.Count > 0)
                    {
                        result.Rows.Add(remote["fchrGroupID"], local.Tables[0].Rows[0]["fchrGroupCode"], local.Tables[0].Rows[0]["fchrGroupName"]);
                    }
                }
            }
            if (result.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(this, "门店系统中查询不到对应的提货方案！");
                return null;
            }
            // The number is recorded only after a non-empty result, so a failed query keeps the
            // earlier value.
            fchrChangeNo = changeNo;
            return result;
        }

        private void Choose(DataRow group)
        {
            fchrGroupID = Tools.GetStringColumnValue(group["fchrGroupID"]);
            DialogResult = DialogResult.OK;
            Close();
        }
    }
}
