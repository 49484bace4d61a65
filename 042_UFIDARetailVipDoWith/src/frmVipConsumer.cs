/*
 * Shows one member's purchase history. On load it fills in the member's name from VipConsumer and
 * runs the search, and each Search click runs it again with the item filter box. Search fetches
 * the joined sale lines through GetConsumeLines, binds them to the grid, and totals flotMoney into
 * the footer label. The grid's columns are tied to the query's fields by DataPropertyName.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.VipDoWith
{
    /// <summary>
    /// 会员消费查询: the sale lines of one member (StrVipConsumer), newest first, filtered by a part
    /// of the item's code or name, with the total amount.
    /// </summary>
    public class frmVipConsumer : Form
    {
        private Label label1;
        private Label lblConsumerName;
        private ExTextBox txtItem;
        private Button BtnSearch;
        private DataGridView dgvConsumer;
        private Label label2;
        private Label lblTotal;

        public frmVipConsumer()
        {
            InitializeComponent();
            // StrVipConsumer must be set before the form is shown, because the Load handler reads
            // it for both the name and the first search.
            Load += new EventHandler(frmVipConsumer_Load);
        }

        /// <summary>
        /// 会员ID
        /// </summary>
        public string StrVipConsumer { get; set; }

        private void InitializeComponent()
        {
            label1 = new Label();
            lblConsumerName = new Label();
            txtItem = new ExTextBox();
            BtnSearch = new Button();
            dgvConsumer = new DataGridView();
            label2 = new Label();
            lblTotal = new Label();
            ((System.ComponentModel.ISupportInitialize)dgvConsumer).BeginInit();
            SuspendLayout();
            label1.Location = new Point(12, 15);
            label1.Size = new Size(50, 18);
            label1.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_label1_Text;
            lblConsumerName.Location = new Point(62, 15);
            lblConsumerName.Size = new Size(200, 18);
            txtItem.Location = new Point(280, 10);
            txtItem.Size = new Size(300, 24);
            txtItem.Caption = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_txtItem_Caption;
            txtItem.ToolTips = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_txtItem_ToolTips;
            BtnSearch.Location = new Point(590, 10);
            BtnSearch.Size = new Size(75, 24);
            BtnSearch.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_BtnSearch_Text;
            BtnSearch.Click += new EventHandler(BtnSearch_Click);
            string[] headers =
            {
                UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_Column1_HeaderText, UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_Column2_HeaderText,
                UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_Column3_HeaderText, UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_Column4_HeaderText,
                UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_Column5_HeaderText, UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_Column6_HeaderText,
                UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_Column7_HeaderText, UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_Column8_HeaderText,
                UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_Column9_HeaderText
            };
            string[] fields = { "fchrCode", "fdtmDate", "fchrItemCode", "fchrItemName", "fchrSpec", "flotQuantity", "flotPrice", "flotMoney", "flotCurrentPoint" };
            dgvConsumer.AutoGenerateColumns = false;
            for (int i = 0; i < fields.Length; i++)
            {
                DataGridViewTextBoxColumn column = new DataGridViewTextBoxColumn();
                column.Name = "Column" + (i + 1);
                column.DataPropertyName = fields[i];
                column.HeaderText = headers[i];
                dgvConsumer.Columns.Add(column);
            }
            dgvConsumer.AllowUserToAddRows = false;
            dgvConsumer.AllowUserToDeleteRows = false;
            dgvConsumer.ReadOnly = true;
            dgvConsumer.Location = new Point(12, 44);
            dgvConsumer.Size = new Size(760, 380);
            dgvConsumer.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            label2.Location = new Point(12, 436);
            label2.Size = new Size(80, 18);
            label2.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            label2.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_label2_Text;
            lblTotal.Location = new Point(92, 436);
            lblTotal.Size = new Size(200, 18);
            lblTotal.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            ClientSize = new Size(784, 462);
            Controls.AddRange(new Control[] { label1, lblConsumerName, txtItem, BtnSearch, dgvConsumer, label2, lblTotal });
            Name = "frmVipConsumer";
            ShowInTaskbar = false;
            Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_frmVipConsumer_Text;
            ((System.ComponentModel.ISupportInitialize)dgvConsumer).EndInit();
            ResumeLayout(false);
        }

        private void frmVipConsumer_Load(object sender, EventArgs e)
        {
            // A null StrVipConsumer is sent as an empty string, which matches only a member whose
            // ID is empty.
            lblConsumerName.Text = Tools.GetStringColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text,
                "SELECT fnarConsumerName FROM VipConsumer WHERE fchrVipConsumerID = @id", new SqlParameter("@id", StrVipConsumer ?? string.Empty)));
            Search();
        }

        private void BtnSearch_Click(object sender, EventArgs e)
        {
            Search();
        }

        private void Search()
        {
            DataTable lines = GetConsumeLines(StrVipConsumer, txtItem.ControlValue);
            dgvConsumer.DataSource = lines;
            // The total covers only the rows that pass the current filter and is formatted with
            // the money format from the system settings.
            lblTotal.Text = Tools.GetDblColumnValue(lines.Compute("SUM(flotMoney)", null)).ToString(SysPara.FormatMoney());
        }

        /// <summary>
        /// The member's sale lines whose item code or name contains itemText (all when empty).
        /// </summary>
        public static DataTable GetConsumeLines(string vipConsumerID, string itemText)
        {
            // When @item is empty after trimming, the item filter is off; otherwise "ab" keeps
            // lines whose item code or name contains "ab". Because Item is left-joined, lines with
            // no matching item still appear when the filter is off but never when it is on. Newest
            // vouchers come first, and ties are broken by voucher code.
            string sql = "SELECT v.fchrCode, v.fdtmDate, i.fchrItemCode, i.fchrItemName, i.fchrSpec, d.flotQuantity, d.flotPrice, d.flotMoney, v.flotCurrentPoint"
                + " FROM RetailVouch v INNER JOIN RetailVouchDetail d ON d.fchrRetailVouchID = v.fchrRetailVouchID"
                + " LEFT JOIN Item i ON i.fchrItemID = d.fchrItemID"
                + " WHERE v.fchrVipConsumerID = @id AND (@item = '' OR i.fchrItemCode LIKE '%' + @item + '%' OR i.fchrItemName LIKE '%' + @item + '%')"
                + " ORDER BY v.fdtmDate DESC, v.fchrCode";
            return SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sql,
                new SqlParameter("@id", vipConsumerID ?? string.Empty), new SqlParameter("@item", (itemText ?? string.Empty).Trim())).Tables[0];
        }
    }
}
