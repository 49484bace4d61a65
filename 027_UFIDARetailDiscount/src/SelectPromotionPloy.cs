/*
 * Promotion plan picker: plan rows are read with a parameterised query joining PromotionUnitGroup
 * and PromotionPloy for the bill date and shown in a grid whose only editable column is a check
 * box. Checked plans are remembered by unit-group ID in checkedIDs, which survives every reload.
 * Toggling raises click_PromotionCheckDelegate, which can veto the change. IniForm or
 * IniFormAction turn the checked and must-execute plans into the public parallel lists through
 * SetSelected, and the caller reads those lists afterwards. The isLoading flag stops toggles while
 * the grid is being filled or redrawn in code.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 促销方案选择器（由 UFrmPromotionPicker 承载在收银界面）：列出当天可执行的促销方案，
    /// 收银员勾选方案（click_PromotionCheckDelegate）或按“执行”（click_PromotionExecDelegate）；
    /// SalesPromotion 按条件 PromotionPloyID 初始化（IniForm/IniFormAction）后读取选中的方案列表。
    /// </summary>
    public class SelectPromotionPloy : Form
    {
        /// <summary>
        /// A false return makes ToggleRow undo the check change it just made.
        /// </summary>
        public delegate bool Click_PromotionCheckDelegate(object sender, EventArgs e);
        public delegate void Click_PromotionExecDelegate(object sender, EventArgs e);

        /// <summary>勾选方案时由收银界面执行促销；返回 false 时撤消勾选</summary>
        public event Click_PromotionCheckDelegate click_PromotionCheckDelegate;
        /// <summary>按“执行”时由收银界面执行所勾选的方案</summary>
        public event Click_PromotionExecDelegate click_PromotionExecDelegate;

        /// <summary>预览时忽略的促销价（按促销方式ID）</summary>
        public static Hashtable ignorePrices = new Hashtable();
        /// <summary>预览时去掉的减价方式</summary>
        public static Hashtable deletes = new Hashtable();
        /// <summary>预览时去掉的打折方式</summary>
        public static Hashtable rateDeletes = new Hashtable();
        /// <summary>促销方式ID对应的须追加（AND）到享受范围的过滤条件</summary>
        public static Dictionary<string, string> ignoreItemRange = new Dictionary<string, string>();

        private DataGridView dgSelect;
        private Button btnExec;
        private Button btnUNSelect;
        /// <summary>
        /// Rows of dtPlans are in the same order as the grid rows. ToggleRow and SetdgCheckState
        /// map a grid index to a plan through this alignment, so both must always be refreshed
        /// together by ShowPlans.
        /// </summary>
        private DataTable dtPlans = new DataTable();
        /// <summary>
        /// Holds unit-group IDs, not plan IDs. Only PromotionUNSelect clears it fully. The
        /// CancelAll action removes only the IDs in its filtered list.
        /// </summary>
        private readonly List<string> checkedIDs = new List<string>();
        /// <summary>
        /// Set while the grid is filled or its boxes are redrawn in code, so ToggleRow ignores
        /// those changes.
        /// </summary>
        private bool isLoading = false;

        private DataTable itemData;
        private DateTime billDate = DateTime.Now;
        private string promotionPloyID = "";
        private bool allowDiscountCard = true;
        /// <summary>
        /// True when the last SetSelected received at least one row.
        /// </summary>
        private bool isSelectValueSuccee = false;
        private bool hasPresent = false;
        /// <summary>
        /// These six lists are parallel: index i in each list describes the same selected unit
        /// group.
        /// </summary>
        private ArrayList promotionUnitGroupIDList = new ArrayList();
        private ArrayList promotionPloyIDList = new ArrayList();
        private ArrayList vipPriceRuleList = new ArrayList();
        private ArrayList promotionUnitGroupNameList = new ArrayList();
        private ArrayList promotionPloyNameList = new ArrayList();
        private ArrayList promotionPloyTitleList = new ArrayList();

        public SelectPromotionPloy()
        {
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            this.dgSelect = new DataGridView();
            this.btnExec = new Button();
            this.btnUNSelect = new Button();
            this.SuspendLayout();
            this.dgSelect.Dock = DockStyle.Fill;
            this.dgSelect.AllowUserToAddRows = false;
            this.dgSelect.AllowUserToDeleteRows = false;
            this.dgSelect.RowHeadersVisible = false;
            this.dgSelect.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.dgSelect.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            this.dgSelect.Name = "dgSelect";
            this.dgSelect.CellContentClick += new DataGridViewCellEventHandler(this.dgSelect_CellContentClick);
            this.dgSelect.KeyDown += new KeyEventHandler(this.dgSelect_KeyDown);
            this.btnExec.Dock = DockStyle.Bottom;
            this.btnExec.Height = 32;
            this.btnExec.Name = "btnExec";
            this.btnExec.Text = UFIDA_Retail_Discount.RES_STR_CONTROL_SelectPromotionPloy_btApply_Text;
            this.btnExec.Click += new EventHandler(this.btnExec_Click);
            this.btnUNSelect.Dock = DockStyle.Bottom;
            this.btnUNSelect.Height = 32;
            this.btnUNSelect.Name = "btnUNSelect";
            this.btnUNSelect.Text = UFIDA_Retail_Discount.RES_STR_CONTROL_SelectPromotionPloy_btnUNSelect_Text;
            this.btnUNSelect.Click += new EventHandler(this.PromotionUNSelect);
            this.ClientSize = new Size(423, 588);
            this.Controls.Add(this.dgSelect);
            this.Controls.Add(this.btnExec);
            this.Controls.Add(this.btnUNSelect);
            this.FormBorderStyle = FormBorderStyle.None;
            this.Name = "SelectPromotionPloy";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Text = UFIDA_Retail_Discount.RES_STR_CONTROL_SelectPromotionPloy_Text;
            this.ResumeLayout(false);
        }

        #region 属性
        /// <summary>用于预览的货品列表（单据的副本）</summary>
        public DataTable ItemData
        {
            get { return itemData; }
            set { itemData = value; }
        }

        public DateTime BillDate
        {
            get { return billDate; }
            set { billDate = value; }
        }

        /// <summary>
        /// 可选方案的条件，如 “ fchrPromotionUnitGroupID in (''A'',''B'')”（单引号已加倍）
        /// </summary>
        public string PromotionPloyID
        {
            get { return promotionPloyID; }
            // A null value is stored as an empty string, which LoadPlans treats as "no filter".
            set { promotionPloyID = value ?? ""; }
        }

        /// <summary>选中的方案都允许同时使用折扣卡</summary>
        public bool AllowDiscountCard
        {
            get { return allowDiscountCard; }
        }

        public bool IsSelectValueSuccee
        {
            get { return isSelectValueSuccee; }
        }

        /// <summary>选中的方案含有赠品或赠券方式</summary>
        public bool HasPresent
        {
            get { return hasPresent; }
        }

        public ArrayList PromotionUnitGroupIDList { get { return promotionUnitGroupIDList; } }
        public ArrayList PromotionPloyIDList { get { return promotionPloyIDList; } }
        public ArrayList VipPriceRuleList { get { return vipPriceRuleList; } }
        public ArrayList PromotionUnitGroupNameList { get { return promotionUnitGroupNameList; } }
        public ArrayList PromotionPloyNameList { get { return promotionPloyNameList; } }
        public ArrayList PromotionPloyTitleList { get { return promotionPloyTitleList; } }
        #endregion

        #region 方案列表
        /// <summary>
        /// 单据日期有效的方案；condition 为 “字段 in (ID列表)” 时只取列表中的
        /// </summary>
        private DataTable LoadPlans(string condition)
        {
            List<SqlParameter> parameters = new List<SqlParameter>();
            // Only the date part is compared. A plan counts from its start date inclusive up to
            // its end date exclusive, and stopped plans are left out.
            parameters.Add(new SqlParameter("@date", billDate.Date));
            string sql = "SELECT g.fchrPromotionUnitGroupID, g.fchrPromotionUnitGroupName, p.fchrPromotionPloyID,"
                + " p.fchrPromotionPloyName, p.fchrPromotionPloyTitle, p.fchrVipPriceRule,"
                + " ISNULL(p.fbitAllowDiscountCard,0) AS fbitAllowDiscountCard, ISNULL(p.fbitMustBeExec,0) AS fbitMustBeExec,"
                + " (SELECT COUNT(*) FROM PromotionPloyDetail d WHERE d.fchrPromotionUnitGroupID=g.fchrPromotionUnitGroupID"
                + " AND d.ftinPromotionUnitMode IN (4,5)) AS fintPresentCount"
                + " FROM PromotionUnitGroup g INNER JOIN PromotionPloy p ON p.fchrPromotionPloyID=g.fchrPromotionPloyID"
                + " WHERE ISNULL(p.fbitStopExec,0)=0 AND p.fdtmStartDate<=@date AND p.fdtmEndDate>@date";
            // Doubled quotes in the condition are undone before matching. A condition that does
            // not have the form "field in (...)" for one of the two named fields, the empty string
            // included, adds no filter at all.
            Match match = Regex.Match((condition ?? "").Replace("''", "'"), @"^\s*(fchrPromotionUnitGroupID|fchrPromotionPloyID)\s+in\s*\((.*)\)\s*$", RegexOptions.IgnoreCase);
            if (match.Success)
            {
                string field = match.Groups[1].Value.Equals("fchrPromotionPloyID", StringComparison.OrdinalIgnoreCase) ? "p.fchrPromotionPloyID" : "g.fchrPromotionUnitGroupID";
                List<string> names = new List<string>();
                // Each quoted ID becomes its own parameter. For example, "fchrPromotionUnitGroupID
                // in ('A','B')" becomes "g.fchrPromotionUnitGroupID IN (@id0,@id1)". The IDs are
                // never pasted into the SQL text.
                foreach (Match id in Regex.Matches(match.Groups[2].Value, @"'((?:[^']|'')*)'"))
                {
                    string name = "@id" + names.Count;
                    names.Add(name);
                    parameters.Add(new SqlParameter(name, id.Groups[1].Value.Replace("''", "'")));
                }
                // With no quoted IDs the filter becomes IN (NULL), which SQL matches against no
                // row, so an empty list gives no plans rather than all of them.
                sql += " AND " + field + " IN (" + (names.Count > 0 ? string.Join(",", names.ToArray()) : "NULL") + ")";
            }
            sql += " ORDER BY p.fchrPromotionPloyCode, g.ftinOrder";
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sql, parameters.ToArray());
            return ds.Tables[0];
        }

        private void ShowPlans(DataTable dt)
        {
            isLoading = true;
            dtPlans = dt;
            dgSelect.Rows.Clear();
            // 列只建一次：勾选方案时（列表自己的 CellContentClick 中）也会重新列出方案
            if (dgSelect.Columns.Count == 0)
            {
                DataGridViewCheckBoxColumn colCheck = new DataGridViewCheckBoxColumn();
                colCheck.Name = "colCheck";
                colCheck.HeaderText = "";
                colCheck.FillWeight = 15;
                dgSelect.Columns.Add(colCheck);
                dgSelect.Columns.Add("colTitle", "活动主题");
                dgSelect.Columns.Add("colName", "方案");
                dgSelect.Columns.Add("colMust", "必须执行");
            }
            foreach (DataRow row in dt.Rows)
            {
                string id = Tools.GetStringColumnValue(row["fchrPromotionUnitGroupID"]);
                // Each row's check box is restored from checkedIDs, so a reload keeps the
                // cashier's choices for plans that are still listed.
                dgSelect.Rows.Add(checkedIDs.Contains(id), Tools.GetStringColumnValue(row["fchrPromotionPloyTitle"]),
                    Tools.GetStringColumnValue(row["fchrPromotionUnitGroupName"]),
                    Tools.GetBoolColumnValue(row["fbitMustBeExec"]) ? "√" : "");
            }
            // Every column after the check box is made read-only on each call, so the check box is
            // the only editable cell.
            for (int i = 1; i < dgSelect.Columns.Count; i++)
            {
                dgSelect.Columns[i].ReadOnly = true;
            }
            isLoading = false;
        }

        /// <summary>
        /// 重新列出当天可执行的全部方案，保留勾选
        /// </summary>
        public void InitPromotionList()
        {
            // The empty condition lists every plan valid on the bill date, with no ID filter.
            ShowPlans(LoadPlans(""));
        }

        /// <summary>
        /// 收银员直接执行促销：可选方案中勾选的和必须执行的；勾选的都不能执行时提示没有可执行的促销活动；
        /// 都没有勾选而只有一个方案时取该方案
        /// </summary>
        public void IniForm()
        {
            // The filtered plan list is used only to build the selection. dtPlans and the grid are
            // not changed here.
            DataTable dt = LoadPlans(promotionPloyID);
            List<DataRow> selected = new List<DataRow>();
            foreach (DataRow row in dt.Rows)
            {
                if (checkedIDs.Contains(Tools.GetStringColumnValue(row["fchrPromotionUnitGroupID"])) || Tools.GetBoolColumnValue(row["fbitMustBeExec"]))
                {
                    selected.Add(row);
                }
            }
            // Example: the cashier checked plan A, but A is not in the filtered list and nothing
            // there is must-execute. The message is shown and the selection stays empty. With
            // nothing checked and exactly one listed plan, that plan is taken.
            if (selected.Count == 0 && checkedIDs.Count > 0)
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("促销活动", "ZXHD0009");
            }
            else if (selected.Count == 0 && dt.Rows.Count == 1)
            {
                selected.Add(dt.Rows[0]);
            }
            SetSelected(selected);
        }

        /// <summary>
        /// 由收银界面驱动：SalesPromotion_Exec 取可选方案中勾选的和必须执行的；
        /// SalesPromotion_ExecAll 勾选并取全部可选方案；SalesPromotion_CancelAll 取消全部勾选。
        /// </summary>
        public void IniFormAction(string action)
        {
            DataTable dt = LoadPlans(promotionPloyID);
            List<DataRow> selected = new List<DataRow>();
            foreach (DataRow row in dt.Rows)
            {
                string id = Tools.GetStringColumnValue(row["fchrPromotionUnitGroupID"]);
                // Any action other than the two named ones, SalesPromotion_Exec included, falls to
                // the default branch.
                switch (action)
                {
                    case "SalesPromotion_ExecAll":
                        if (!checkedIDs.Contains(id))
                        {
                            checkedIDs.Add(id);
                        }
                        selected.Add(row);
                        break;
                    // CancelAll unchecks only the plans in this filtered list and leaves the
                    // selection empty, even for must-execute plans.
                    case "SalesPromotion_CancelAll":
                        checkedIDs.Remove(id);
                        break;
                    default:
                        if (checkedIDs.Contains(id) || Tools.GetBoolColumnValue(row["fbitMustBeExec"]))
                        {
                            selected.Add(row);
                        }
                        break;
                }
            }
            SetSelected(selected);
            // The check boxes are redrawn from dtPlans, the last list shown, not from the filtered
            // dt built here.
            SetdgCheckState();
        }

        private void SetSelected(List<DataRow> selected)
        {
            // New list objects replace the old ones, so a list the caller fetched earlier keeps
            // the previous selection.
            promotionUnitGroupIDList = new ArrayList();
            promotionPloyIDList = new ArrayList();
            vipPriceRuleList = new ArrayList();
            promotionUnitGroupNameList = new ArrayList();
            promotionPloyNameList = new ArrayList();
            promotionPloyTitleList = new ArrayList();
            allowDiscountCard = true;
            hasPresent = false;
            foreach (DataRow row in selected)
            {
                promotionUnitGroupIDList.Add(Tools.GetStringColumnValue(row["fchrPromotionUnitGroupID"]));
                promotionPloyIDList.Add(Tools.GetStringColumnValue(row["fchrPromotionPloyID"]));
                vipPriceRuleList.Add(Tools.GetStringColumnValue(row["fchrVipPriceRule"]));
                promotionUnitGroupNameList.Add(Tools.GetStringColumnValue(row["fchrPromotionUnitGroupName"]));
                promotionPloyNameList.Add(Tools.GetStringColumnValue(row["fchrPromotionPloyName"]));
                promotionPloyTitleList.Add(Tools.GetStringColumnValue(row["fchrPromotionPloyTitle"]));
                // allowDiscountCard is the AND of all selected plans, so it stays true for an
                // empty selection. hasPresent is the OR, so it stays false.
                allowDiscountCard = allowDiscountCard && Tools.GetBoolColumnValue(row["fbitAllowDiscountCard"]);
                hasPresent = hasPresent || Tools.GetIntColumnValue(row["fintPresentCount"]) > 0;
            }
            isSelectValueSuccee = selected.Count > 0;
        }

        /// <summary>
        /// 列表中有未勾选的必须执行方案
        /// </summary>
        public bool CheckHasMustBeExec()
        {
            // Only the plans last shown in the grid are checked, not the list behind
            // PromotionPloyID.
            foreach (DataRow row in dtPlans.Rows)
            {
                if (Tools.GetBoolColumnValue(row["fbitMustBeExec"])
                    && !checkedIDs.Contains(Tools.GetStringColumnValue(row["fchrPromotionUnitGroupID"])))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// 按记录的勾选刷新列表的勾选框
        /// </summary>
        public void SetdgCheckState()
        {
            isLoading = true;
            // Both counts bound the loop, so a grid and plan table of different lengths cannot
            // cause an index error.
            for (int i = 0; i < dgSelect.Rows.Count && i < dtPlans.Rows.Count; i++)
            {
                dgSelect.Rows[i].Cells[0].Value = checkedIDs.Contains(Tools.GetStringColumnValue(dtPlans.Rows[i]["fchrPromotionUnitGroupID"]));
            }
            isLoading = false;
        }

        /// <summary>
        /// 取消全部选择
        /// </summary>
        public void PromotionUNSelect(object sender, EventArgs e)
        {
            // The check delegate is not raised here, so the cashier's screen is not asked to
            // re-run promotions.
            checkedIDs.Clear();
            SetSelected(new List<DataRow>());
            SetdgCheckState();
        }

        public void SetdgSelectFocus()
        {
            dgSelect.Focus();
            // Without a current cell, Space in dgSelect_KeyDown would do nothing, so the first
            // check box is made current.
            if (dgSelect.Rows.Count > 0 && dgSelect.CurrentCell == null)
            {
                dgSelect.CurrentCell = dgSelect.Rows[0].Cells[0];
            }
        }
        #endregion

        #region 事件
        private void ToggleRow(int rowIndex)
        {
            // Toggles caused by loading or redrawing, and header or out-of-range indexes, are
            // ignored.
            if (isLoading || rowIndex < 0 || rowIndex >= dtPlans.Rows.Count)
            {
                return;
            }
            string id = Tools.GetStringColumnValue(dtPlans.Rows[rowIndex]["fchrPromotionUnitGroupID"]);
            bool wasChecked = checkedIDs.Contains(id);
            // The choice is flipped before the delegate runs, so anything the handler calls on
            // this form, such as IniFormAction, already sees the new choice.
            if (wasChecked)
            {
                checkedIDs.Remove(id);
            }
            else
            {
                checkedIDs.Add(id);
            }
            // With no subscriber the change is kept. A false return restores the previous state.
            if (click_PromotionCheckDelegate != null && !click_PromotionCheckDelegate(this, EventArgs.Empty))
            {
                if (wasChecked)
                {
                    checkedIDs.Add(id);
                }
                else
                {
                    checkedIDs.Remove(id);
                }
            }
            // All boxes are redrawn from checkedIDs so a vetoed click does not leave its box
            // flipped.
            SetdgCheckState();
        }

        private void dgSelect_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            // Only clicks in the check-box column toggle a plan.
            if (e.ColumnIndex == 0)
            {
                ToggleRow(e.RowIndex);
            }
        }

        private void dgSelect_KeyDown(object sender, KeyEventArgs e)
        {
            // Space toggles the current row and Enter acts as the 执行 button. Both mark the key as
            // handled so the grid does not process it as well.
            if (e.KeyCode == Keys.Space && dgSelect.CurrentRow != null)
            {
                ToggleRow(dgSelect.CurrentRow.Index);
                e.Handled = true;
            }
            else if (e.KeyCode == Keys.Enter)
            {
                btnExec_Click(sender, e);
                e.Handled = true;
            }
        }

        private void btnExec_Click(object sender, EventArgs e)
        {
            // With no subscriber, pressing 执行 does nothing.
            if (click_PromotionExecDelegate != null)
            {
                click_PromotionExecDelegate(this, EventArgs.Empty);
            }
        }
        #endregion
    }
}
